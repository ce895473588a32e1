/*
 * One report row: a list of cells under "c" plus an optional text override, which is omitted when
 * null.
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
	public class ReportDataRow
	{
		/// <summary>
		/// Starts DataPoints as an empty list so cells can be added at once. An empty list is still
		/// written as "c": [].
		/// </summary>
		public ReportDataRow()
		{
			DataPoints = new List<ReportDataPoint>();
		}
		[JsonProperty("textOverride", DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate, NullValueHandling = NullValueHandling.Ignore)]
		public string RowTextOverride { get; set; }

		[JsonProperty("c", DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate, NullValueHandling = NullValueHandling.Ignore)]
		public List<ReportDataPoint> DataPoints { get; set; }

	}
}
