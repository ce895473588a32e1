using System;

namespace RalveLia.Config {
	#region ConfigScheduledReport Class
	public class ConfigScheduledReport {

		#region */ Enumerations /*
		public enum EmailFormats : int {
			HtmlPlusPlainText = 0,
			PlainTextOnly = 1,
			Pdf = 2,
			Csv = 3,
			HTML = HtmlPlusPlainText,
			Html = HtmlPlusPlainText,
			PlainText = PlainTextOnly
		}
		#endregion

		public ConfigScheduledReport.EmailFormats EmailFormat;
		public Int32 Frequency=1;
		public DateTime DateLastSentUTC=DateTime.MinValue;
		public string ReportType="standard";
		public string ReportID=String.Empty;
		public bool ShowCharts=true;
		public string ToAddress =""; 
		public string CCAddress =""; 
		public string SubjectOverride="";
		public string Message="";
		public string GUID="";
		public string LanguageOverride="";
		/// <summary>
		/// 2.x: the day the report is next sent, the report's name, and whether it is a custom report.
		/// </summary>
		public DateTime Day=DateTime.Today;
		public string SubReportName="";
		public bool Custom=false;
		#region */ Initializer /*
		public ConfigScheduledReport() {
			this.GUID=System.Guid.NewGuid().ToString("N");
		}
		#endregion
	}

	#endregion
}
