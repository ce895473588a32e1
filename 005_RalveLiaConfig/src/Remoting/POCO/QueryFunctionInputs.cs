/*
 * Only settable properties, so it serializes to JSON as the inputsJson string of EnqueueQuery and
 * ExecuteAndWait.
 */
using System;
using System.Collections.Generic;

namespace RalveLia.Config.Remoting.POCO {
	/// <summary>
	/// The inputs of a query function (such as "/Activity/Totals"), sent as JSON.
	/// </summary>
	[Serializable]
	public class QueryFunctionInputs {
		public bool Async { get; set; }
		public int SiteID { get; set; }
		public DateTime DateStart { get; set; }
		public DateTime DateStop { get; set; }
		/// <summary>
		/// Defaults to None, the first QueryGroupOptions value.
		/// </summary>
		public QueryGroupOptions GroupBy { get; set; }
		public int MaxRows { get; set; }
		public string OrderBy { get; set; }
		public bool UseSpiderDataset { get; set; }
		/// <summary>
		/// Has no initializer, so it is null unless set.
		/// </summary>
		public List<string> ItemsToInclude { get; set; }
		public string Collection { get; set; }
		public string File { get; set; }
		public int CompetitorID { get; set; }
		public int KeywordID { get; set; }
		public string SpiderFilter { get; set; }
		public int SeoSearchEngineId { get; set; }
		public bool IncludeQueryStringItems { get; set; }
	}
}
