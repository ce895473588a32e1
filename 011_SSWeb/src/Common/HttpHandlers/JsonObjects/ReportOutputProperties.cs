/*
 * Echoes the query settings of one report item back to the client: request id, timing, report and
 * sub-report names, date range, subtitle parameters, site, ordering, grouping, row limit and
 * filters. It appears under the "query" key, either through
 * ReportHandlerResult.ReportItem.Properties or when WriteToJson writes it into a writer that is
 * building an object.
 */
using SmartAssembly.Attributes;
using System;
using System.Collections.Generic;
using System.Web;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace SSWeb.Common.HttpHandlers.JsonObjects
{
	[DoNotObfuscateType]
	[Serializable]
	public class ReportOutputProperties
	{

		/// <summary>
		/// All members use IgnoreAndPopulate and ignore nulls. A value of 0 in requestID, siteID,
		/// rows, competitorId or keywordId is therefore omitted, just like a null string.
		/// </summary>
		[JsonProperty("requestID", DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate, NullValueHandling = NullValueHandling.Ignore)]
		public int requestID { get; set; }

		[JsonProperty("generationMilliseconds", DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate, NullValueHandling = NullValueHandling.Ignore)]
		public long generationMilliseconds { get; set; }

		[JsonProperty("reportId", DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate, NullValueHandling = NullValueHandling.Ignore)]
		public string reportId { get; set; }

		[JsonProperty("reportName", DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate, NullValueHandling = NullValueHandling.Ignore)]
		public string reportName { get; set; }

		[JsonProperty("subReportName", DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate, NullValueHandling = NullValueHandling.Ignore)]
		public string subReportName { get; set; }

		/// <summary>
		/// Dates are carried as strings, so their format is whatever the code assigning them
		/// produces.
		/// </summary>
		[JsonProperty("dateBegin", DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate, NullValueHandling = NullValueHandling.Ignore)]
		public string dateBegin { get; set; }

		[JsonProperty("dateEnd", DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate, NullValueHandling = NullValueHandling.Ignore)]
		public string dateEnd { get; set; }

		/// <summary>
		/// subtitleParams is omitted when null; an empty list is written as [].
		/// </summary>
		[JsonProperty("subtitleParams", DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate, NullValueHandling = NullValueHandling.Ignore)]
		public List<string> subtitleParams { get; set; }

		[JsonProperty("siteID", DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate, NullValueHandling = NullValueHandling.Ignore)]
		public int siteID { get; set; }

		[JsonProperty("orderBy", DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate, NullValueHandling = NullValueHandling.Ignore)]
		public string orderBy { get; set; }

		[JsonProperty("groupBy", DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate, NullValueHandling = NullValueHandling.Ignore)]
		public string groupBy { get; set; }

		[JsonProperty("rows", DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate, NullValueHandling = NullValueHandling.Ignore)]
		public int rows { get; set; }

		/// <summary>
		/// itemsToInclude stays a single string here, unlike the comma-split list built in
		/// ReportInputs.ToQueryFunctionInputs.
		/// </summary>
		[JsonProperty("itemsToInclude", DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate, NullValueHandling = NullValueHandling.Ignore)]
		public string itemsToInclude { get; set; }

		[JsonProperty("collection", DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate, NullValueHandling = NullValueHandling.Ignore)]
		public string collection { get; set; }

		[JsonProperty("file", DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate, NullValueHandling = NullValueHandling.Ignore)]
		public string file { get; set; }

		[JsonProperty("competitorId", DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate, NullValueHandling = NullValueHandling.Ignore)]
		public int competitorId { get; set; }

		[JsonProperty("keywordId", DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate, NullValueHandling = NullValueHandling.Ignore)]
		public int keywordId { get; set; }
		[JsonProperty("siteName", DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate, NullValueHandling = NullValueHandling.Ignore)]
		public string siteName { get; set; }

		[JsonProperty("filterSet", DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate, NullValueHandling = NullValueHandling.Ignore)]
		public string filterSet { get; set; }

		/// <summary>
		/// Writes the property name "query" and then this object as indented raw JSON, so the
		/// writer must be inside an open object. JsonTextWriter throws if a property name is
		/// written where one is not allowed. ReportItem.Properties uses the same key, so both paths
		/// produce the same shape.
		/// </summary>
		public void WriteToJson(JsonTextWriter w)
		{
			string json = JsonConvert.SerializeObject(this, Newtonsoft.Json.Formatting.Indented);
			w.WritePropertyName("query");
			w.WriteRawValue(json);
		}

	}
}
