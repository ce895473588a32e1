using System;
using System.Web;
using System.Web.UI.WebControls;
using System.Web.UI;

namespace SSWeb.Client.Popups
{
	public class PopupValues
	{
		public string	ReportType = "";	// the report to display
		public string	ReportID = "";		// the item within that report to display
		public DateTime StartDate = DateTime.MinValue;	//reset display start date
		public DateTime EndDate = DateTime.MinValue;	//reset display end date
		public int		Rows = 0;			//reset display size (rows)
		public string	Sort = "";			//sort graphical summary - by name by count
		public string	ChartType	= "";	//used to update Type in SummaryIcons
		public string	ChartValue1 = "";	//passed along to SummaryIcons to set ChartType per chart[0]
		public string	ChartValue2 = "";	//passed along to SummaryIcons to set ChartType per chart[1]
		public string	INTFile		= "";	//specific INT file to open
		public string	FilterSetGuid   = "";   // filter set to use for filtering data

		public PopupValues() {}
		public PopupValues(HttpRequest req)
		{
			if (req["ReportType"] != null)
				ReportType = req["ReportType"].ToLower(System.Globalization.CultureInfo.InvariantCulture);

			if (req["ReportID"] != null)
				ReportID = req["ReportID"];
	
			if (req["StartDate"] != null && req["StartDate"] != "")
				StartDate = DateTime.Parse(req["StartDate"]);
	
			if (req["EndDate"] != null && req["EndDate"] != "")
				EndDate = DateTime.Parse(req["EndDate"]);

			if (req["Rows"] != null && req["Rows"] != "")
				Rows = Convert.ToInt32(req["Rows"]);
	
			if (req["Sort"] != null)
				Sort = req["Sort"];

			if (req["ChartType"] != null)
				ChartType = req["ChartType"];
	
			if (req["ChartValue1"] != null)
				ChartValue1 = req["ChartValue1"];
	
			if (req["ChartValue2"] != null)
				ChartValue2 = req["ChartValue2"];

			if (req["INTFile"] != null)
				INTFile = req["INTFile"];

			if (req["FilterSetGuid"] != null)
			    FilterSetGuid = req["FilterSetGuid"];
		}
	}
}
