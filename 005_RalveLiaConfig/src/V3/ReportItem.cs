using System;
using System.Collections.Generic;
using System.Xml;

namespace RalveLia.Config.V3 {
	public enum ReportItemTableType {
		Standard=0,
		Summary=1
	}

	public delegate string GetLocalizedStringDelegate(string resourceID);

	/// <summary>
	/// One report item of ReportConfig.xml: the service query that feeds it, its table columns
	/// and its chart. Lists in attributes are separated by '|' (query parts) or ',' (names).
	/// </summary>
	public class ReportItem {
		public string ReportID="";
		public string TitleResourceName="";
		public string QueryTable="";
		public string[] QueryParams=new string[0];
		public string[] QueryWheres=new string[0];
		public bool QueryUseSpiderDataset=false;
		public string DefaultSort="";
		public string DefaultGroupBy="";
		public List<string> GroupByOptions=new List<string>();
		public string ChartRenderEngine="DEFAULT";
		public string ChartRenderInfo="";
		public string ChartXColumn="";
		public string ChartYColumns="";
		public int TableType=(int)ReportItemTableType.Standard;
		public bool ShowRank=true;
		public bool IncludeQueryStringItems=false;
		public string ItemsToInclude="";
		public TableColumn[] TableColumns=new TableColumn[0];

		/// <summary>
		/// The column with the ID, ignoring case; null when there is none.
		/// </summary>
		public TableColumn GetColumn(string columnID) {
			return Array.Find(TableColumns, delegate(TableColumn c) { return string.Compare(c.ColumnID, columnID, true)==0; });
		}

		/// <summary>
		/// Reads the attributes of the current ReportItem element and its Column children.
		/// </summary>
		public void LoadFromXml(XmlTextReader reader) {
			ReportID=reader["reportID"] ?? ReportID;
			TitleResourceName=reader["titleResourceName"] ?? TitleResourceName;
			QueryTable=reader["queryTable"] ?? QueryTable;
			QueryParams=Split(reader["queryParams"], '|');
			QueryWheres=Split(reader["queryWheres"], '|');
			QueryUseSpiderDataset=reader["queryUseSpiderDataset"]!=null && Convert.ToBoolean(reader["queryUseSpiderDataset"]);
			DefaultSort=reader["defaultSort"] ?? DefaultSort;
			DefaultGroupBy=reader["defaultGroupBy"] ?? DefaultGroupBy;
			GroupByOptions=new List<string>(Split(reader["groupByOptions"], ','));
			ChartRenderEngine=reader["chartRenderEngine"] ?? ChartRenderEngine;
			ChartRenderInfo=reader["chartRenderInfo"] ?? ChartRenderInfo;
			ChartXColumn=reader["chartXColumn"] ?? ChartXColumn;
			ChartYColumns=reader["chartYColumns"] ?? ChartYColumns;
			if(reader["tableType"]!=null) {
				TableType=Convert.ToInt32(reader["tableType"]);
			}
			if(reader["showRank"]!=null) {
				ShowRank=Convert.ToBoolean(reader["showRank"]);
			}
			IncludeQueryStringItems=reader["includeQueryStringItems"]!=null && Convert.ToBoolean(reader["includeQueryStringItems"]);
			ItemsToInclude=reader["itemsToInclude"] ?? ItemsToInclude;
			List<TableColumn> columns=new List<TableColumn>();
			if(!reader.IsEmptyElement) {
				int depth=reader.Depth;
				while(reader.Read() && reader.Depth>depth) {
					if(reader.NodeType==XmlNodeType.Element && reader.Name=="Column") {
						TableColumn column=new TableColumn();
						column.LoadFromXml(reader);
						columns.Add(column);
					}
				}
			}
			TableColumns=columns.ToArray();
		}

		internal static string[] Split(string value, char separator) {
			if(string.IsNullOrEmpty(value)) {
				return new string[0];
			}
			return value.Split(separator);
		}
	}

	public class StandardReportItem {
		public string ReportItemID="";
	}

	/// <summary>
	/// A standard report: a titled list of report items.
	/// </summary>
	public class StandardReport {
		public string ReportID="";
		public string TitleResourceName="";
		public StandardReportItem[] ReportItems=new StandardReportItem[0];
	}
}
