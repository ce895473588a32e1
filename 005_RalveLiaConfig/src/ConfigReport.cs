using System;
using System.Collections.Generic;
using System.Data;

namespace RalveLia.Config {
	#region ConfigReport Class
	/// <summary>
	/// A 2.x report: a titled set of report items shown tableColumns to a row. Standard reports
	/// come from SSReportConfig.xml; a user's own (custom) reports are kept in the user's
	/// CustomReports. The items are reportItems in Visual Basic (ReportItems here, as custom
	/// reports of the current version hold their own reportItems).
	/// </summary>
	[Serializable]
	public class ConfigReport : CustomReport {
		protected static XmlFileCacheEntry cacheEntry;

		public string subReportName="";
		public bool custom=false;
		public int tableColumns=1;
		public bool removeSummaryTopResults=false;
		public ConfigReportItem[] ReportItems=new ConfigReportItem[0];

		public static DataSet ConfigDataSet {
			get {
				cacheEntry=XmlFileCache.Load("SSReportConfig.xml", "SSReportConfig.xsd", true, true);
				return cacheEntry.ds;
			}
		}

		/// <summary>
		/// The named report with its items filled from SSReportItemConfig.xml: a custom report of
		/// the user, or a standard report. Null when there is no such report.
		/// </summary>
		public static ConfigReport GetReport(string reportName, bool custom, ConfigUser user) {
			ConfigReport report=null;
			if(custom) {
				foreach(CustomReport cr in user.CustomReports) {
					ConfigReport r=cr as ConfigReport;
					if(r!=null && r.subReportName==reportName) {
						report=r;
					}
				}
			} else {
				report=GetStandardReport(reportName);
			}
			if(report==null) {
				return null;
			}
			List<ConfigReportItem> items=new List<ConfigReportItem>();
			foreach(ConfigReportItem saved in report.ReportItems) {
				ConfigReportItem item=ConfigReportItem.FromConfig(saved.reportItemName, saved.tableWidth, saved.tableHeight);
				if(item!=null) {
					item.custom=saved.custom;
					items.Add(item);
				}
			}
			report.ReportItems=items.ToArray();
			report.custom=custom;
			return report;
		}

		protected static ConfigReport GetStandardReport(string reportName) {
			DataRow[] rows=ConfigDataSet.Tables["ReportDefinition"].Select("ReportType='Standard' AND ReportName='"+reportName.Replace("'", "''")+"'");
			if(rows.Length==0) {
				return null;
			}
			ConfigReport report=new ConfigReport();
			report.subReportName=reportName;
			report.name=reportName;
			report.tableColumns=(int)rows[0]["TableColumns"];
			List<ConfigReportItem> items=new List<ConfigReportItem>();
			foreach(DataRow sub in rows[0].GetChildRows("ReportDefinition_SubReport")) {
				ConfigReportItem item=new ConfigReportItem();
				item.reportItemName=(string)sub["SubReportName"];
				item.tableWidth=item.tableHeight=0;
				items.Add(item);
			}
			report.ReportItems=items.ToArray();
			return report;
		}

		/// <summary>
		/// The standard reports followed by the user's custom reports.
		/// </summary>
		public static ConfigReport[] GetAllReports(ConfigUser user) {
			List<ConfigReport> reports=new List<ConfigReport>();
			foreach(DataRow row in ConfigDataSet.Tables["ReportDefinition"].Select("ReportType='Standard'")) {
				reports.Add(GetReport((string)row["ReportName"], false, user));
			}
			foreach(CustomReport cr in user.CustomReports) {
				ConfigReport r=cr as ConfigReport;
				if(r!=null) {
					reports.Add(GetReport(r.subReportName, true, user));
				}
			}
			return reports.ToArray();
		}

		/// <summary>
		/// Every report item a report can hold.
		/// </summary>
		public static ConfigReportItem[] GetReportItems(ConfigUser user) {
			List<ConfigReportItem> items=new List<ConfigReportItem>();
			foreach(DataRow row in SSReportItemConfigFile.ConfigDataSet.Tables["ReportItemDefinition"].Rows) {
				items.Add(ConfigReportItem.FromConfig((string)row["ReportItemName"], 0, 0));
			}
			return items.ToArray();
		}
	}

	/// <summary>
	/// Names imported by the 2.x report renderer; no members are used.
	/// </summary>
	public class ConfigReportGroup {
	}

	public class ConfigSiteReportGroup {
	}
	#endregion
}
