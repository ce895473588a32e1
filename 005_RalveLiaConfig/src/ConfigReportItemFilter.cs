using System;
using System.Data;

namespace RalveLia.Config {
	/// <summary>
	/// A 2.x filter of one report item: rows whose FilterField is like FilterQuery are left out.
	/// </summary>
	[Serializable]
	public class ConfigReportItemFilter {
		public string ReportName="";
		public string FilterField="";
		public string FilterQuery="";
		public string FriendlyName="";

		/// <summary>
		/// The table columns (TableItem rows of SSReportItemConfig.xml) of the named report item;
		/// empty when there is no such item.
		/// </summary>
		public static DataRow[] getFields(string reportItemName, bool isCustom, ConfigUser user) {
			DataRow[] items=SSReportItemConfigFile.ConfigDataSet.Tables["ReportItemDefinition"].Select("ReportItemName='"+reportItemName.Replace("'", "''")+"'");
			return items.Length==0 ? new DataRow[0] : items[0].GetChildRows("ReportItemDefinition_TableItem");
		}
	}
}
