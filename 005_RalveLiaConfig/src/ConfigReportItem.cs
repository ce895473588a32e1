using System;
using System.Data;
using System.Drawing;
using System.Xml.Serialization;

namespace RalveLia.Config {
	#region ConfigReportItem Class
	/// <summary>
	/// A 2.x report item: its service query (with #!SITEID!#, #!STARTDATE!#, #!ENDDATE!#,
	/// #!SELECTNUM!# and #!FILTERS!# placeholders), its table and its chart, as defined in
	/// SSReportItemConfig.xml.
	/// </summary>
	[Serializable]
	public class ConfigReportItem {
		public string reportItemName="";
		/// <summary>
		/// A case of the 2.x renderer: "Default" (top rows), "Date" (daily), "Day" (day of week),
		/// "Hourly", "Month", "Pie", "Path", "ByEngine", "Visitor", or "Geographic-Country-" and
		/// "Geographic-Region-" followed by map and column, e.g. "Geographic-Country-World-Visits".
		/// </summary>
		public string reportType="Default";
		public string query="";
		public int rows=-1;
		public int tableWidth=600;
		public int tableHeight=300;
		public bool custom=false;
		public ConfigReportTable tableItem=new ConfigReportTable();
		public ConfigReportGraph graphItem=new ConfigReportGraph();

		/// <summary>
		/// The definition of the named item from SSReportItemConfig.xml, sized as given; null when
		/// there is no such item.
		/// </summary>
		public static ConfigReportItem FromConfig(string name, int width, int height) {
			DataRow[] rows=SSReportItemConfigFile.ConfigDataSet.Tables["ReportItemDefinition"].Select("ReportItemName='"+name.Replace("'", "''")+"'");
			if(rows.Length==0) {
				return null;
			}
			DataRow row=rows[0];
			ConfigReportItem item=new ConfigReportItem();
			item.reportItemName=name;
			item.reportType=(string)row["ReportType"];
			item.query=(string)row["Query"];
			item.rows=(int)row["Rows"];
			item.tableWidth=width>0 ? width : (int)row["TableWidth"];
			item.tableHeight=height>0 ? height : (int)row["TableHeight"];
			item.tableItem.showRank=bool.Parse((string)row["ShowRank"]);
			foreach(DataRow col in row.GetChildRows("ReportItemDefinition_TableItem")) {
				ConfigReportTableItem ti=new ConfigReportTableItem();
				ti.datafield=(string)col["DataField"];
				ti.tableColumnName=(string)col["TableColumnName"];
				ti.size=col["Size"].ToString();
				ti.align=(string)col["Align"];
				ti.isFilter=col["isFilter"]!=DBNull.Value && bool.Parse((string)col["isFilter"]);
				ti.expression=col["Expression"]==DBNull.Value ? "" : (string)col["Expression"];
				ti.doTotal=bool.Parse((string)col["DoTotal"]);
				ti.canResolve=bool.Parse((string)col["CanResolve"]);
				ti.Clickable=bool.Parse((string)col["Clickable"]);
				item.tableItem.tableItems=Append(item.tableItem.tableItems, ti);
			}
			if(row["GraphType"]!=DBNull.Value) {
				ConfigReportGraphItem gi=new ConfigReportGraphItem();
				gi.graphItemName=name;
				gi.type=(string)row["GraphType"];
				gi.xCordField=(string)row["XCordField"];
				gi.xCordName=(string)row["XCordName"];
				gi.yCordField=(string)row["YCordField"];
				gi.yCordName=(string)row["YCordName"];
				item.graphItem.graphName=name;
				item.graphItem.graphTitle=name;
				item.graphItem.graphWidth=item.tableWidth;
				item.graphItem.graphHeight=item.tableHeight;
				item.graphItem.graphItems=new ConfigReportGraphItem[] { gi };
			}
			return item;
		}

		protected static ConfigReportTableItem[] Append(ConfigReportTableItem[] list, ConfigReportTableItem item) {
			ConfigReportTableItem[] result=new ConfigReportTableItem[list.Length+1];
			list.CopyTo(result, 0);
			result[list.Length]=item;
			return result;
		}
	}

	[Serializable]
	public class ConfigReportTable {
		public bool showRank=true;
		public ConfigReportTableItem[] tableItems=new ConfigReportTableItem[0];
	}

	/// <summary>
	/// A table column of a 2.x report item: the data field shown, its header and its layout.
	/// </summary>
	[Serializable]
	public class ConfigReportTableItem {
		public string datafield="";
		public string tableColumnName="";
		public string size="";
		public string align="";
		public bool isFilter=false;
		public string expression="";
		public bool doTotal=false;
		public bool canResolve=false;
		public bool Clickable=false;
	}

	/// <summary>
	/// One data series of a 2.x chart: the fields plotted on each axis and their captions.
	/// </summary>
	[Serializable]
	public class ConfigReportGraphItem {
		public string graphItemName="";
		public string type="Bar";
		public string xCordField="";
		public string xCordName="";
		public string yCordField="";
		public string yCordName="";
	}
	#endregion
}
