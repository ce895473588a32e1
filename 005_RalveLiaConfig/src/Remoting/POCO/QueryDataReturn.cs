using System;
using System.Collections;
using System.Data;

namespace RalveLia.Config.Remoting.POCO {
	/// <summary>
	/// The result of a stats query: its rows, the totals row(s) for the footer, and for queries
	/// that answer with several tables (the welcome page), those tables by name.
	/// </summary>
	[Serializable]
	public class QueryDataReturn {
		public DataTable TableData;
		public DataTable FooterData;
		public Hashtable MultiResultTables;
	}
}
