#region Using Directives

using RalveLia.Config.Remoting.POCO;
using SSWeb.HelperClasses;
using SSWeb.HelperClasses.Reports;
using SSWeb.HelperClasses.ServerReporting;
using System;
using System.Text;
using System.Web.UI.WebControls;
#endregion

namespace SSWeb.Admin.Popups
{
	/// <summary>
	/// Exports report data to a caller specified format.
	/// </summary>
	public partial class frmExportReport : CustomPage
	{
		#region Fields (1) 

		/// <summary>
		/// The ReportRequestInfo for the current session

		/// </summary>
		public ReportRequestInfo ReportRequestData
		{
			get
			{
				// Same session key as the email popup; an empty request is stored when none
				// exists.
				var r = Session["ServerReportRequestInfo"] as ReportRequestInfo;
				if (r == null)
				{ Session["ServerReportRequestInfo"] = r = new ReportRequestInfo(); }
				return r;
			}
		}
		#endregion Fields 

		#region Methods (4) 
		#region Constructors (1) 

		// OnInit
		/// <summary>
		/// OnInit events for this page

		/// </summary>
		/// <param name="e">Event Arguments</param>
		protected override void OnInit(EventArgs e)
		{
			btnExport.Click += btnExport_Click;
			Load += Page_Load;
			base.OnInit(e);
		}

		#endregion Constructors 

		#region Event Handlers (2) 

		/// <summary>
		/// Generate the export
		/// </summary>
		/// <param name="sender">Sending object</param>
		/// <param name="e">Click args</param>
		private void btnExport_Click(object sender, EventArgs e)
		{
			// The page's own markup is cleared so only the exported data reaches the response.
			Controls.Clear();

			// With buffering off, the headers go out at Flush and the report text follows.
			Response.BufferOutput = false;
			Response.Clear();

			Response.ContentType = "application/octet-stream";
			// The report item id names the file when present, otherwise "ExportedData"; the
			// extension is .csv for CSV and .txt for TAB.
			var fileName = ReportRequestData.TheReportSettings.ReportItemId.HasValue() ? ReportRequestData.TheReportSettings.ReportItemId : "ExportedData";
			Response.AddHeader("content-disposition", lstExport.SelectedValue == "CSV" ? "attachment; filename=\"" + fileName + ".csv\"" : "attachment; filename=\"" + fileName + ".txt\"");
			Response.Flush();

			var renderer = new ServerReportRenderer();
			renderer.DeliveryFormat = lstExport.SelectedValue == "CSV" ? SSWeb.HelperClasses.Reports.ReportDeliveryFormat.ExportCommaSeparated : SSWeb.HelperClasses.Reports.ReportDeliveryFormat.ExportTabDelimited;

			// Results are looked up by the request guid held in the session.
			QueryDataReturn[] results = ServerQueryRequestManager.GetReportRequestResults(ReportRequestData.RequestGuid);

			var sb = new StringBuilder();
			renderer.WriteReportResults(sb, results, ReportRequestData);

			Response.Write(sb.ToString());
		}

		// Page_Load
		/// <summary>
		/// Sets the page title and fills the list of export formats.
		/// </summary>
		/// <param name="sender">The object calling this message</param>
		/// <param name="e">The arguments for the call</param>
		protected void Page_Load(object sender, EventArgs e)
		{
			Title = GlobalStrings.Export;
			if (!IsPostBack)
			{
				lstExport.Items.Add(GlobalStrings.FileType_CSV, "CSV");
				lstExport.Items.Add(GlobalStrings.FileType_TAB, "TAB");
			}
		}
		#endregion Event Handlers 
		#endregion Methods 
	}
}
