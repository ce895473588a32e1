using System;
using System.Collections.Generic;

namespace RalveLia.Config.Remoting.POCO {
	/// <summary>
	/// A query function's status and, once Completed, its rows; sent as JSON.
	/// </summary>
	[Serializable]
	public class QueryResult {
		public bool Completed { get; set; }
		public List<QueryResultRow> TableData { get; set; }
	}

	/// <summary>
	/// One row of a query function's result; a function fills the columns it has.
	/// </summary>
	[Serializable]
	public class QueryResultRow {
		public int ID { get; set; }
		public string Name { get; set; }
		public DateTime? Date { get; set; }
		public long Hits { get; set; }
		public long Views { get; set; }
		public long Visits { get; set; }
		public long Visitors { get; set; }
		public long UniqueVisits { get; set; }
		public long NewVisits { get; set; }
		public long ReturnVisits { get; set; }
		public long BandwidthBytes { get; set; }
		public long RawBandwidthBytes { get; set; }
	}
}
