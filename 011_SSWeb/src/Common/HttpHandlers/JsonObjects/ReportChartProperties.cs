namespace SSWeb.Common.HttpHandlers.JsonObjects
{
	using System;
	using Newtonsoft.Json;
	using SmartAssembly.Attributes;

	/// <summary>
	///   Properties of a chart(s) to be created
	/// </summary>
	[DoNotObfuscateType]
	[Serializable]
	public class ReportChartProperties
	{
		/// <summary>
		///   Type of chart: line, area, column, pie
		/// </summary>
		[JsonProperty(PropertyName = "type", DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate, NullValueHandling = NullValueHandling.Ignore)]
		public string ChartType { get; set; }

		/// <summary>
		///   Maximum number of data points in the chart 
		/// </summary>
		[JsonProperty(PropertyName = "rows", DefaultValueHandling = DefaultValueHandling.Include)]
		public int MaxDataPoints { get; set; }

		/// <summary>
		///   Resolution to use when viewing geographic data
		/// </summary>
		[JsonProperty(PropertyName = "resolution", DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate, NullValueHandling = NullValueHandling.Ignore)]
		public string GeographicZoomType { get; set; }

		/// <summary>
		///   Region to display for geographic data
		/// </summary>
		[JsonProperty(PropertyName = "region", DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate, NullValueHandling = NullValueHandling.Ignore)]
		public string GeographicRegion { get; set; }

		/// <summary>
		///   Write out to the JSON
		/// </summary>
		/// <param name="w"></param>
		public void WriteToJson(JsonTextWriter w)
		{
			// The whole object is serialized using its JsonProperty settings. Null strings are
			// left out, but "rows" is always written, even as 0.
			var json = JsonConvert.SerializeObject(this, Formatting.Indented);
			// The writer must be inside an open JSON object, since this adds a "chart" property
			// whose value is the pre-serialized text.
			w.WritePropertyName("chart");
			w.WriteRawValue(json);
		}
	}
}
