/*
 * Describes one report column for JSON output: its id, label, data type, alignment, sort state,
 * visibility flags and row summary values. It can also write itself into a JSON writer that is
 * already open. Properties marked Include are always written. The others are left out when null or
 * at their default.
 */
using System;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using SmartAssembly.Attributes;

namespace SSWeb.Common.HttpHandlers.JsonObjects
{
	[DoNotObfuscateType]
	[Serializable]
	public class ReportDataColumnProperties
	{
		[JsonProperty("id", DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate, NullValueHandling = NullValueHandling.Ignore)]
		public string id { get; set; }

		[JsonProperty("label", DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate, NullValueHandling = NullValueHandling.Ignore)]
		public string label { get; set; }

		[DoNotObfuscate]
		[DoNotObfuscateType]
		public enum ColumnTypes
		{

			text,
			date,
			number
		}
		/// <summary>
		/// StringEnumConverter writes the member name, so type appears as "text", "date" or
		/// "number" rather than 0, 1 or 2, and renaming a member changes the output. Include means
		/// the default value, text, is written too.
		/// </summary>
		[JsonProperty("type", DefaultValueHandling = DefaultValueHandling.Include)]
		[JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
		public ReportDataColumnProperties.ColumnTypes type { get; set; }

		[JsonProperty("align", DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate, NullValueHandling = NullValueHandling.Ignore)]
		public string align { get; set; }

		[JsonProperty("sorted", DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate, NullValueHandling = NullValueHandling.Ignore)]
		public string sorted { get; set; }

		[JsonProperty("visible", DefaultValueHandling = DefaultValueHandling.Include)]
		public bool visible { get; set; }

		[JsonProperty("showInTable", DefaultValueHandling = DefaultValueHandling.Include)]
		public bool showInTable { get; set; }

		[JsonProperty("rowTotalRaw", DefaultValueHandling = DefaultValueHandling.Include)]
		public string RowTotalRaw { get; set; }

		[JsonProperty("rowTotal", DefaultValueHandling = DefaultValueHandling.Include)]
		public string RowTotalFormatted { get; set; }

		[JsonProperty("rowAverage", DefaultValueHandling = DefaultValueHandling.Include)]
		public string RowAverageFormatted { get; set; }

		[JsonProperty("rowCount", DefaultValueHandling = DefaultValueHandling.Include)]
		public int RowCount { get; set; }

		/// <summary>
		/// Serializes this column as indented JSON and writes it as a raw value. The writer must
		/// therefore be at a position that accepts a value, such as inside an array or right after
		/// a property name.
		/// </summary>
		public void WriteToJson(JsonTextWriter w)
		{
			string json = JsonConvert.SerializeObject(this, Newtonsoft.Json.Formatting.Indented);
			w.WriteRawValue(json);
		}
	}
}
