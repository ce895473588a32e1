using System;
using System.Collections;
using System.Xml.Schema;
using System.Data;
using System.Web;
using System.Web.Security;

namespace RalveLia.Config {
	#region SSReportItemConfigFile

	public class SSReportItemConfigFile {
		#region */ Data /*
		protected static XmlFileCacheEntry cacheEntry;
		#endregion
		#region */ Properties /*
		public static DataSet ConfigDataSet {
			get {
				cacheEntry=XmlFileCache.Load("SSReportItemConfig.xml", "SSReportItemConfig.xsd", true, true);
				return cacheEntry.ds;
			}
		}
		#endregion
		#region */ Indexing Functions /*
		private SSReportItemConfigFile() {
				}

		public static SortedList GetUniqueFilterFields() {
			DataTable DataTableItem;
			SortedList ssl=new SortedList();

			try {
				DataTableItem=ConfigDataSet.Tables["TableItem"];
				foreach(DataRow row in DataTableItem.Rows) {
					if(row["isFilter"]!=DBNull.Value 
						&& Boolean.Parse(row["isFilter"].ToString()) 
						&& !ssl.Contains(row["Datafield"])) {
						ssl[row["Datafield"]]=row["TableColumnName"];
					}
				}
			}catch {
				//do nothing...
			}
			return ssl;
		}

		#endregion
	}

	#endregion
}
