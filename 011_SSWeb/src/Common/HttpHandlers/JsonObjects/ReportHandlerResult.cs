/*
 * Top-level JSON response for a report request: request id, title, generation time, the inputs
 * used, and a list of report items. Each item carries query properties, chart and table settings,
 * columns, body rows and footer rows. Every member uses IgnoreAndPopulate with null-ignoring, so
 * nulls are left out. Zero values, such as a RequestID or GenerationMilliseconds of 0, are left
 * out as well.
 */
using SmartAssembly.Attributes;
using System.Collections.Generic;
using System;
using Newtonsoft.Json;
using System.Web;


namespace SSWeb.Common.HttpHandlers.JsonObjects
{

	[DoNotObfuscateType]
	[Serializable]
	public class ReportHandlerResult
	{
		/// <summary>
		/// ReportItems starts as an empty list, so a result with no items still serializes
		/// "reportItems": [].
		/// </summary>
		public ReportHandlerResult()
		{
			ReportItems = new List<ReportItem>();
		}

		[JsonProperty("requestID", DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate, NullValueHandling = NullValueHandling.Ignore)]
		public int RequestID { get; set; }

		[JsonProperty("title", DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate, NullValueHandling = NullValueHandling.Ignore)]
		public string Title { get; set; }
		[JsonProperty("generationMilliseconds", DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate, NullValueHandling = NullValueHandling.Ignore)]
		public long GenerationMilliseconds { get; set; }

		/// <summary>
		/// ReportInputs has no JsonProperty attributes, so its members are written under their own
		/// property names, such as DateStart and siteID.
		/// </summary>
		[JsonProperty("inputParameters", DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate, NullValueHandling = NullValueHandling.Ignore)]
		public ReportInputs InputParameters { get; set; }
		[JsonProperty("reportItems", DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate, NullValueHandling = NullValueHandling.Ignore)]
		public List<ReportItem> ReportItems { get; set; }

		/// <summary>
		/// Each item in a report is returned as an entry into reportItems
		/// which can have a chart and/or table
		/// </summary>
		[DoNotObfuscateType]
		[Serializable]
		public class ReportItem
		{
			/// <summary>
			/// These properties come from the client, but the client-provided values
			/// are integrated with the report definition to create the final report item
			/// </summary>
			[JsonProperty("query", DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate, NullValueHandling = NullValueHandling.Ignore)]
			public ReportOutputProperties Properties { get; set; }

			/// <summary>
			/// Chart and table are each omitted when null, so an item may carry either, both or
			/// neither.
			/// </summary>
			[JsonProperty("chart", DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate, NullValueHandling = NullValueHandling.Ignore)]
			public ReportChartProperties Chart { get; set; }

			[JsonProperty("table", DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate, NullValueHandling = NullValueHandling.Ignore)]
			public ReportTableProperties Table { get; set; }
			[JsonProperty("cols", DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate, NullValueHandling = NullValueHandling.Ignore)]
			public List<ReportDataColumnProperties> Columns { get; set; }

			[JsonProperty("rows", DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate, NullValueHandling = NullValueHandling.Ignore)]
			public List<ReportDataRow> Rows { get; set; }

			/// <summary>
			/// Footers reuse the row type, so footer cells go through the same RawValue translation
			/// as body rows.
			/// </summary>
			[JsonProperty("footers", DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate, NullValueHandling = NullValueHandling.Ignore)]
			public List<ReportDataRow> Footers { get; set; }

		}
	}
}
