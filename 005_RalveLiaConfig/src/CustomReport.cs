using System;
using System.Xml.Serialization;

namespace RalveLia.Config {
	/// <summary>
	/// A user's report made of several report items, each a CustomReportRequest.
	/// </summary>
	[Serializable]
	[XmlInclude(typeof(ConfigReport))]
	public class CustomReport {
		public string guid=Guid.NewGuid().ToString("N");
		public string name="";
		public CustomReportRequest[] reportItems=new CustomReportRequest[0];
		public ReportRequestDateRangeOption defaultDateRange=ReportRequestDateRangeOption.Last30Days;
		public bool lockDateRange;
		public string defaultFilterSetGuid="";
		public bool lockFilterSet;
	}
}
