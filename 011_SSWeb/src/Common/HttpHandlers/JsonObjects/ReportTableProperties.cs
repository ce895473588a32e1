using Newtonsoft.Json;
using SmartAssembly.Attributes;
using System;
using System.Web;

namespace SSWeb.Common.HttpHandlers.JsonObjects
{
	[DoNotObfuscateType]
	[Serializable]
	public class ReportTableProperties
	{
		/// <summary>
		/// The table is shown unless a caller turns it off; ShowRank and ShowPercentages start
		/// false.
		/// </summary>
		public ReportTableProperties()
		{
			Visible = true;
		}
		/// <summary>
		/// Optionally have a sequenced rank column shown that lists the row numbers
		/// </summary>
		[JsonProperty("showRank", DefaultValueHandling = DefaultValueHandling.Include)]
		public bool ShowRank { get; set; }
		/// <summary>
		/// Optionally show percentage rank by row
		/// </summary>
		[JsonProperty("showPercentages", DefaultValueHandling = DefaultValueHandling.Include)]
		public bool ShowPercentages { get; set; }
		/// <summary>
		/// Optionally hide the table component
		/// </summary>
		[JsonProperty("visible", DefaultValueHandling = DefaultValueHandling.Include)]
		public bool Visible { get; set; }
	}
}
