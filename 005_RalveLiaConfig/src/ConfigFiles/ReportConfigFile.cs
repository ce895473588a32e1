/*
 * Reads ReportConfig.xml in one forward pass and keeps its report items and standard reports in
 * dictionaries keyed case-insensitively by report ID. A later entry with the same ID replaces an
 * earlier one. The lookups return null for an unknown or null ID.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using RalveLia.Config.V3;

namespace RalveLia.Config.ConfigFiles {
	/// <summary>
	/// The report items and standard reports of ReportConfig.xml:
	/// &lt;ReportConfig&gt;&lt;ReportItem reportID=".." ...&gt;&lt;Column columnID=".." .../&gt;&lt;/ReportItem&gt;
	/// &lt;StandardReport reportID=".." titleResourceName=".."&gt;&lt;Item reportItemID=".."/&gt;&lt;/StandardReport&gt;&lt;/ReportConfig&gt;
	/// </summary>
	public class ReportConfigFile {
		public Dictionary<string, ReportItem> ReportItems=new Dictionary<string, ReportItem>(StringComparer.OrdinalIgnoreCase);
		public Dictionary<string, StandardReport> StandardReports=new Dictionary<string, StandardReport>(StringComparer.OrdinalIgnoreCase);

		public void Load(string filePath) {
			using(XmlTextReader reader=new XmlTextReader(filePath)) {
				reader.XmlResolver=null;
				StandardReport report=null;
				List<StandardReportItem> items=new List<StandardReportItem>();
				while(reader.Read()) {
					// An end tag closes the open standard report and gives it the Item elements
					// gathered since its start tag.
					if(reader.NodeType==XmlNodeType.EndElement && reader.Name=="StandardReport" && report!=null) {
						report.ReportItems=items.ToArray();
						report=null;
					}
					if(reader.NodeType!=XmlNodeType.Element) {
						continue;
					}
					switch(reader.Name) {
						case "ReportItem":
							ReportItem item=new ReportItem();
							// LoadFromXml is handed the reader while it sits on the ReportItem
							// element.
							item.LoadFromXml(reader);
							ReportItems[item.ReportID]=item;
							break;
						case "StandardReport":
							report=new StandardReport();
							report.ReportID=reader["reportID"] ?? "";
							report.TitleResourceName=reader["titleResourceName"] ?? "";
							StandardReports[report.ReportID]=report;
							items=new List<StandardReportItem>();
							// A self-closing StandardReport has no end tag, so it is closed here
							// and its ReportItems are left unset.
							if(reader.IsEmptyElement) {
								report=null;
							}
							break;
						case "Item":
							StandardReportItem sri=new StandardReportItem();
							sri.ReportItemID=reader["reportItemID"] ?? "";
							// Items are collected for the report last started and are kept only if
							// its end tag is met.
							items.Add(sri);
							break;
					}
				}
			}
		}

		/// <summary>
		/// Null when no report item has the ID.
		/// </summary>
		public ReportItem GetReportItem(string reportID) {
			ReportItem item;
			// A null ID is looked up as the empty string, which is the key of a report stored
			// without a reportID attribute.
			return ReportItems.TryGetValue(reportID ?? "", out item) ? item : null;
		}

		public StandardReport GetStandardReport(string reportID) {
			StandardReport report;
			return StandardReports.TryGetValue(reportID ?? "", out report) ? report : null;
		}
	}
}
