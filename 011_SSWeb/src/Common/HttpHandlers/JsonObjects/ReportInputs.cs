/*
 * Collects the parameters of a report request, either from the query string through
 * FromQueryString or as fixed values through SampleData. ToQueryFunctionInputs turns them into
 * QueryFunctionInputs for running a query, combining these request values with three settings
 * taken from the report item passed in. Only the non-custom branch of FromQueryString fills the
 * date range and query options. A custom report gets just the format, type, id, site and request
 * id.
 */
using System;
using System.IO;
using System.Linq;
using System.Web;
using RalveLia.Config.Remoting.POCO;
using RalveLia.Config.V3;
using EvbeDex.Common;
using EvbeDex.Web;
using SmartAssembly.Attributes;
using SSWeb.HelperClasses;

namespace SSWeb.Common.HttpHandlers.JsonObjects
{
	[Serializable]
	[DoNotObfuscateType]
	public class ReportInputs
	{
		public string OutputFormat { get; set; }

		public DateTime DateStart { get; set; }

		public DateTime DateEnd { get; set; }

		public enum ReportTypes
		{
			ReportItem = 0,
			CustomReport = 1,
			Preset = 2
		}
		public ReportTypes ReportType { get; set; }
		public string ReportId { get; set; }
		public string siteName { get; set; }
		public int siteID { get; set; }

		public int requestID { get; set; }
		public string orderBy { get; set; }
		public string groupBy { get; set; }
		public string collection { get; set; }
		public string file { get; set; }

		public int rows { get; set; }
		public int competitorId { get; set; }
		public int keywordId { get; set; }
		public string chartyvalues { get; set; }
		public string chartType { get; set; }
		public string spiderFilter { get; set; }
		public string filterSet { get; set; }
		public int seoEngineId { get; set; }
        public int serverId { get; set; }

		/// <summary>
		/// Returns fixed inputs for a Top_Pages report item on site 1 with JSON output, ending at
		/// today's date.
		/// </summary>
		public static ReportInputs SampleData(HttpRequest request)
		{
			return new ReportInputs {
				ReportType = ReportTypes.ReportItem,
				ReportId = "Top_Pages",
				siteName = "test.com",
				siteID = 1,
				requestID = 1,
				DateStart = new DateTime(2014, 03, 01),
				DateEnd = DateTime.Now.Date,
				orderBy = "views desc",
				groupBy = "day",
				rows = 100,
				collection = "",
				file = "",
				competitorId = 1,
				keywordId = 1,
				chartyvalues = "views",
				chartType = "bar",
				spiderFilter = "",
				OutputFormat = "json",
				filterSet = "",
				seoEngineId = 1, 
                serverId = 0
			};
		}

		public QueryFunctionInputs ToQueryFunctionInputs(ReportItem ri)
		{
			// ItemsToInclude is split on commas, so "a,b" gives ["a", "b"]. A null or empty value
			// gives a one-element list holding an empty string, not an empty list. GroupBy is
			// parsed by ServiceCommunication.ParseGroupOption, and DateEnd becomes DateStop.
			var inputs = new QueryFunctionInputs {
				Async = false,
				DateStart = this.DateStart,
				DateStop = this.DateEnd,
				SiteID = this.siteID,
				GroupBy = ServiceCommunication.ParseGroupOption(this.groupBy),
				MaxRows = this.rows,
				OrderBy = this.orderBy,
				UseSpiderDataset = ri.QueryUseSpiderDataset,
				ItemsToInclude = (ri.ItemsToInclude ?? "").Split(',').ToList(),
				Collection = this.collection,
				File = this.file,
				CompetitorID = this.competitorId,
				KeywordID = this.keywordId,
				SpiderFilter = this.spiderFilter,
				SeoSearchEngineId = this.seoEngineId,
				IncludeQueryStringItems = ri.IncludeQueryStringItems,
			};
			return inputs;
		}


		public static ReportInputs FromQueryString(HttpRequest request)
		{
			// reportType is read twice; a value that is neither custom nor preset produces a
			// ReportItem request.
			var isCustomReport = (request.QueryString["reportType"] ?? "").EqualsInvariant("custom");
			var isPreset = (request.QueryString["reportType"] ?? "").EqualsInvariant("preset");
			var outputFormatVal = request.QueryString["outputFormat"] ?? "";
			// Anything other than csv or pdf, including a missing value, becomes json; for
			// example, outputFormat=xml yields "json".
			var outputFormat = outputFormatVal.EqualsInvariant("csv") ? "csv" : outputFormatVal.EqualsInvariant("pdf") ? "pdf" : "json";

			if (isCustomReport) {
				// Custom reports leave the dates, rows, ordering and filters at their type
				// defaults; for example, DateStart is DateTime.MinValue and rows is 0.
				return new ReportInputs
				{
					OutputFormat = outputFormat,
					ReportType = ReportTypes.CustomReport,
					ReportId = Path.GetFileName(request.Url.AbsolutePath),
					siteName = request.QueryString["siteName"],
					siteID = request.QueryInt("siteID", 1),
					requestID = request.QueryInt("requestID", 1)
				};
			}
			else
			{
				// dt is shared by both TryParse calls, and initializers run in order, so each date
				// reads dt right after its own parse. A missing or unparsable dateBegin falls back
				// to a fixed early date, and dateEnd falls back to the start of tomorrow by the
				// server's local clock. ReportId is the last path segment of the URL, so
				// /reports/Top_Pages gives Top_Pages.
				DateTime dt;
				return new ReportInputs {
					OutputFormat = outputFormat,
					ReportType = isPreset ? ReportTypes.Preset : ReportTypes.ReportItem,
					ReportId = Path.GetFileName(request.Url.AbsolutePath),
					siteName = request.QueryString["siteName"],
					siteID = request.QueryInt("siteID", 1),
					requestID = request.QueryInt("requestID", 1),
					DateStart = DateTime.TryParse(request.QueryString["dateBegin"], out dt) ? dt : new DateTime(2000, 01, 01),
					DateEnd = DateTime.TryParse(request.QueryString["dateEnd"], out dt) ? dt : DateTime.Now.Date.AddDays(1),
					orderBy = request.QueryString["orderBy"],
					groupBy = request.QueryString["groupBy"],
					rows = request.QueryInt("rows", 100),
					collection = request.QueryString["collection"] ?? "",
					file = request.QueryString["file"],
					competitorId = request.QueryInt("competitorID", 1),
					keywordId = request.QueryInt("keywordID", 1),
					chartyvalues = request.QueryString["chartYVals"],
					chartType = request.QueryString["chartType"],
					spiderFilter = request.QueryString["SpiderFilter"],
					filterSet = request.QueryString["filterSet"],
					seoEngineId = request.QueryInt("seoEngineId", 1),
                    serverId = request.QueryInt("serverId", 0)
				};
			}
		}
	}
}
