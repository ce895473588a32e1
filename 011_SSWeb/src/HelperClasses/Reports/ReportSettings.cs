using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Web;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.SEO;

namespace SSWeb.HelperClasses.Reports
{
	///<summary>
	/// Container for report settings.
	///</summary>
	public class ReportSettings
	{
		///<summary>
		/// Associated report item ID
		///</summary>
		public string ReportItemId = "";

		/// <summary>
		/// Start of date range
		/// </summary>
		public DateTime StartDate = DateTime.Now;

		/// <summary>
		/// End of date range
		/// </summary>
		public DateTime StopDate = DateTime.Now;

		/// <summary>
		/// The maximum rows (groupings) to show on the report
		/// </summary>
		public int MaxRows;

		/// <summary>
		/// The minimum rows (groupings) to show on the report
		/// </summary>
		public int MinRows;

		/// <summary>
		/// The field by which to order the results
		/// </summary>
		public string OrderBy = "";

		/// <summary>
		/// Describes how the report data should be rendered as a chart
		/// </summary>
		public string ChartType = "BAR";

		/// <summary>
		/// A list of fields to render on the chart.
		/// </summary>
		public List<string> ChartYVals = new List<string>();

		/// <summary>
		/// Use predefined colors for the chart instead of colors defined in the report
		/// </summary>
		public bool AllowPointColors = true;

		/// <summary>
		/// Chart color override value.
		/// </summary>
		public int ChartColorOverride;

		///<summary>
		/// This value is sent to GetDataQuery to group data results.
		/// If two rows have the same identifier, data will be added to that row instead
		/// of making a new row.  Finally, rows with zero hits are removed and the remaining
		/// rows are sorted by <see cref="OrderBy"/>
		///</summary>
		public string GroupBy = "";

		/// <summary>
		/// This value is set to the dimensions of the report chart
		/// </summary>
		public Size ChartDimensions = new Size(620, 210);

		/// <summary>
		/// When set, this value will override ReportItemPlaceHolder.Text
		/// </summary>
		public string NameOverride = "";

		/// <summary>
		/// Indicates whether naming is forced for this report.
		/// </summary>
		public bool ForceNaming;

		/// <summary>
		/// Indicates whether footers are enabled for this report.
		/// </summary>
		public bool HideFooters;

		/// <summary>
		/// Indicates whether headers are enabled for this report.
		/// </summary>
		public bool HideHeaders;

		/// <summary>
		/// Indicates whether this report should be prepared to be delivered to the user
		/// in html, pdf, or csv format.
		/// </summary>
		public ReportDeliveryFormat DeliveryFormat;

		/// <summary>
		/// Filter set for this report.
		/// </summary>
		public string Filters = "";

		/// <summary>
		/// Name of filter set for this report.
		/// </summary>
		public string FilterSetName = "";

		/// <summary>
		/// Global spider filter for this website.
		/// </summary>
		public string SpiderFilter = "";

		/// <summary>
		/// Indicates whether date range has been overriden from original report configuration
		/// </summary>
		public bool DateRangeHasBeenOveridden;

		/// <summary>
		/// Report ID for help link
		/// </summary>
		public string ReportIDForHelp = string.Empty;

		/// <summary>
		/// Filename of the xml file that holds the query for this data mining report.
		/// </summary>
		public string InteractiveFileName = "";

		/// <summary>
		/// Sets whether the report is an Interactive or static report
		/// </summary>
		public bool IsInteractive;

		/// <summary>
		/// Indicates whether this report is an SEO report
		/// </summary>
		public bool IsSeo;

		/// <summary>
		/// The ID of the competitor a report is related to
		/// </summary>
		public int CompetitorId;

		/// <summary>
		/// The ID of the keyword a report is related to
		/// </summary>
		public int KeywordId;

		/// <summary>
		/// The name of the SEO Competitor
		/// </summary>
		public string CompetitorName = "";

		/// <summary>
		/// The ID of the search engine a report is related to
		/// </summary>
		public int SeoSearchEngineId;

		/// <summary>
		/// The name of the SEO Search Engine
		/// </summary>
		public string SearchEngineName = "";

		/// <summary>
		/// The GUID of the SEO Collection a report is related to
		/// </summary>
		public string SeoCollectionGuid = "";

		/// <summary>
		/// The text of the SEO Keyword
		/// </summary>
		public string KeywordText = "";

		/// <summary>
		/// The maximum search engine ranking columns to show on the report
		/// </summary>
		public int SeoMaxRanking = 100;

		///<summary>
		/// Over-ridden column header text.
		///</summary>
		public Dictionary<int, string> ColumnHeaderOverrideDict;

		/// <summary>
		/// The name of the server holding the site associated with this report
		/// </summary>
		public string ServerName = "";

		/// <summary>
		/// The ID of the server holding the site associated with this report
		/// </summary>
		public int ServerId;

		private ReportSettings Clone()
		{
			return new ReportSettings
			{
				ReportItemId = ReportItemId,
				StartDate = StartDate,
				StopDate = StopDate,
				MaxRows = MaxRows,
				MinRows = MinRows,
				OrderBy = OrderBy,
				ChartType = ChartType,
				ChartYVals = ChartYVals.Clone(),
				ChartColorOverride = ChartColorOverride,
				GroupBy = GroupBy,
				ChartDimensions = ChartDimensions,
				NameOverride = NameOverride,
				ForceNaming = ForceNaming,
				HideFooters = HideFooters,
				HideHeaders = HideHeaders,
				DeliveryFormat = DeliveryFormat,
				Filters = Filters,
				FilterSetName = FilterSetName,
				SpiderFilter = SpiderFilter,
				DateRangeHasBeenOveridden = DateRangeHasBeenOveridden,
				ReportIDForHelp = ReportIDForHelp,
				InteractiveFileName = InteractiveFileName,
				IsInteractive = IsInteractive,
				IsSeo = IsSeo,
				CompetitorId = CompetitorId,
				KeywordId = KeywordId,
				SeoSearchEngineId = SeoSearchEngineId,
				SeoCollectionGuid = SeoCollectionGuid,
				SeoMaxRanking = SeoMaxRanking,
				CompetitorName = CompetitorName,
				SearchEngineName = SearchEngineName,
				KeywordText = KeywordText,
				ColumnHeaderOverrideDict = ColumnHeaderOverrideDict,
				ServerName = ServerName,
				ServerId = ServerId
			};
		}

		/// <summary>
		/// Returns a custom report request for custom SEO reports.
		/// </summary>
		/// <returns></returns>
		private static ReportSettings[] GetSeoReportSettings(ReportSettings baseSettings, ConfigUser user, ConfigSite site)
		{
			var lstReports = new List<ReportSettings>();

			// Force SEO reports don't have the max rows set
			baseSettings.MaxRows = 0;

			// The match is case-insensitive. Any other SEO report ID falls through, so the item
			// yields an empty array and disappears from the output.
			switch (baseSettings.ReportItemId.ToLowerInvariant())
			{
				case "seo_searchenginerankings":
					lstReports.AddRange(GetSearchEngineRankingsReportSettings(baseSettings, user, site));
					break;

				case "seo_keywordrankings":
					lstReports.AddRange(GetKeywordRankingsReportSettings(baseSettings, user, site));
					break;

				case "seo_competitiverankings":
					lstReports.AddRange(GetCompetitiveRankingsReportSettings(baseSettings, user, site));
					break;

				case "seo_keywordrankingtrends":
					lstReports.AddRange(GetKeywordRankingsTrendReportSettings(baseSettings, user, site));
					break;

				case "seo_visibility":
					lstReports.AddRange(GetVisibilityReportSettings(baseSettings, user, site));
					break;

				case "seo_competitivevisibility":
					lstReports.AddRange(GetCompetitiveVisibilityReportSettings(baseSettings, user, site));
					break;

				case "seo_visibilitytrends":
					lstReports.AddRange(GetVisibilityTrendReportSettings(baseSettings, user, site));
					break;

				case "seo_competitivepagerank":
					lstReports.AddRange(GetCompetitivePageRankReportSettings(baseSettings, user));
					break;

				case "seo_pageranktrends":
					lstReports.AddRange(GetPageRankTrendReportSettings(baseSettings, user, site));
					break;

			}

			return lstReports.ToArray();
		}

		private static ReportSettings[] GetSearchEngineRankingsReportSettings(ReportSettings baseSettings, ConfigUser user, ConfigSite site)
		{
			var seoSettings = ServiceCommunication.GetSeoSettings(user.SiteID);
			var sReportNameDynamic = GlobalStrings.ReportItem_SeoSearchEngineRankingsDynamic;

			var lstReports = new List<ReportSettings>();

			// Query uses the USER REMOTE SITE SETTINGS for search engines
			var searchEngines = ServiceCommunication.GetSeoSearchEngines(site.ServerID).Where(s => seoSettings.EnabledSearchEngineIds.Contains(s.id)).ToArray();
			var competitorMatches = seoSettings.competitors.Where(c => c.id == baseSettings.CompetitorId).ToArray();
			var matchingCollection = competitorMatches.Length == 0 ? null : seoSettings.collections.FirstOrDefault(p => p.siteId == competitorMatches[0].id);

			foreach (var searchEngine in searchEngines)
			{
				var customReportRequest = baseSettings.Clone();
				customReportRequest.SeoSearchEngineId = searchEngine.id;
				customReportRequest.NameOverride = string.Format(sReportNameDynamic, searchEngine.name);
				// When no collection matches, the GUID is set to an empty string rather than left
				// as the base value.
				customReportRequest.SeoCollectionGuid = matchingCollection == null ? "" : matchingCollection.guid;

				lstReports.Add(customReportRequest);
			}

			return lstReports.ToArray();
		}

		private static ReportSettings[] GetKeywordRankingsReportSettings(ReportSettings baseSettings, ConfigUser user, ConfigSite site)
		{
			var seoSettings = ServiceCommunication.GetSeoSettings(user.SiteID);
			var sReportNameDynamic = GlobalStrings.ReportItem_SeoKeywordRankingsDynamic;

			var lstReports = new List<ReportSettings>();
			string baseSiteName = site.Name;

			// only one competitor... should only be one
			var competitorMatches = seoSettings.competitors.Where(c => c.id == baseSettings.CompetitorId).ToArray();
			// The site name is used as the title unless a competitor with the requested ID exists.
			if (competitorMatches.Length > 0)
			{
				baseSiteName = competitorMatches[0].name;
			}

			SeoKeyword[] keywords = seoSettings.EnabledKeywords;
			var collectionMatches = seoSettings.collections.Where(c => c.guid == baseSettings.SeoCollectionGuid).ToArray();

			// set up report request to be a keyword rankings for this competitor report, with given keyword
			if (collectionMatches.Length > 0)
			{
				// A matching collection narrows the enabled keywords to its members. With no
				// match, all enabled keywords are used.
				keywords = keywords.Where(k => collectionMatches[0].keywordIds.Contains(k.id)).ToArray();
			}

			// Output is capped at maxKeywords. For example, 12 keywords with a limit of 10 give 10
			// reports.
			for (int i = 0; i < keywords.Length && i < seoSettings.maxKeywords; i++)
			{
				var customReportRequest = baseSettings.Clone();
				customReportRequest.NameOverride = string.Format(sReportNameDynamic, baseSiteName, keywords[i].searchPhrase);
				customReportRequest.KeywordId = keywords[i].id;
				customReportRequest.CompetitorId = baseSettings.CompetitorId;
				lstReports.Add(customReportRequest);
			}

			return lstReports.ToArray();
		}

		private static ReportSettings[] GetCompetitiveRankingsReportSettings(ReportSettings baseSettings, ConfigUser user, ConfigSite site)
		{
			var seoSettings = ServiceCommunication.GetSeoSettings(user.SiteID);
			var searchEngines = ServiceCommunication.GetSeoSearchEngines(site.ServerID);
			string searchEngineName = "";

			// If no engine ID matches, titles are built with an empty engine name.
			foreach (var engine in searchEngines)
			{
				if (engine.id == baseSettings.SeoSearchEngineId)
				{
					searchEngineName = engine.name;
					break;
				}
			}

			var sReportNameDynamic = GlobalStrings.ReportItem_SeoCompetitiveRankingsDynamic;

			var lstReports = new List<ReportSettings>();

			var keywords = seoSettings.EnabledKeywords;
			var collectionMatches = seoSettings.collections.Where(c => c.guid == baseSettings.SeoCollectionGuid).ToArray();
			if (collectionMatches.Length > 0)
			{
				keywords = keywords.Where(k => collectionMatches[0].keywordIds.Contains(k.id)).ToArray();
			}

			for (int i = 0; i < keywords.Length && i < seoSettings.maxKeywords; i++)
			{
				var customReportRequest = baseSettings.Clone();
				customReportRequest.KeywordId = keywords[i].id;
				customReportRequest.SeoSearchEngineId = baseSettings.SeoSearchEngineId;
				customReportRequest.NameOverride = string.Format(sReportNameDynamic, searchEngineName, keywords[i].searchPhrase);
				lstReports.Add(customReportRequest);
			}

			return lstReports.ToArray();
		}

		private static ReportSettings[] GetKeywordRankingsTrendReportSettings(ReportSettings baseSettings, ConfigUser user, ConfigSite site)
		{
			var seoSettings = ServiceCommunication.GetSeoSettings(site.ID);
			var selectedSearchEngine = GetSelectedSeoSearchEngine(baseSettings.SeoSearchEngineId, site.ServerID);
			// With no single enabled competitor matching, a placeholder with ID 0 and an empty
			// name is used.
			var selectedCompetitor = GetSelectedSeoCompetitor(seoSettings, baseSettings.CompetitorId) ?? new SeoCompetitor { id = 0, name = "" };

			var sReportNameDynamic = GlobalStrings.ReportItem_SeoKeywordRankingsTrendDynamic;

			var lstReports = new List<ReportSettings>();

			SeoKeyword[] keywords = seoSettings.EnabledKeywords;
			var collectionMatches = seoSettings.collections.Where(c => c.guid == baseSettings.SeoCollectionGuid).ToArray();
			if (collectionMatches.Length > 0)
			{
				keywords = keywords.Where(k => collectionMatches[0].keywordIds.Contains(k.id)).ToArray();
			}

			for (int i = 0; i < keywords.Length && i < seoSettings.maxKeywords; i++)
			{
				var customReportRequest = baseSettings.Clone();
				customReportRequest.KeywordId = keywords[i].id;
				customReportRequest.CompetitorName = selectedCompetitor.name;
				customReportRequest.KeywordText = keywords[i].searchPhrase;
				customReportRequest.SearchEngineName = selectedSearchEngine == null ? "" : selectedSearchEngine.name;
				customReportRequest.SeoMaxRanking = seoSettings.maxRankingToRetrieve;
				// Each report gets a new dictionary, so the one shared by the clones is never
				// edited. Key 0 holds the period header and key 2 the competitor name.
				customReportRequest.ColumnHeaderOverrideDict = new Dictionary<int, string>();
				customReportRequest.ColumnHeaderOverrideDict[0] = GetGroupByHeaderText(customReportRequest.GroupBy);
				customReportRequest.ColumnHeaderOverrideDict[2] = selectedCompetitor.name;
				customReportRequest.NameOverride = string.Format(sReportNameDynamic, keywords[i].searchPhrase);
				lstReports.Add(customReportRequest);
			}

			return lstReports.ToArray();
		}

		private static ReportSettings[] GetVisibilityReportSettings(ReportSettings baseSettings, ConfigUser user, ConfigSite site)
		{
			var seoSettings = ServiceCommunication.GetSeoSettings(site.ID);
			var sReportNameDynamic = GlobalStrings.ReportItem_SeoVisibilityDynamic;

			var lstReports = new List<ReportSettings>();

			string baseSiteName = "";
			int baseSiteId = 0;
			var collections = seoSettings.collections.Where(c => c.guid == baseSettings.SeoCollectionGuid).ToArray();
			if (collections.Length > 0)
			{
				var competitors = seoSettings.competitors.Where(c => c.id == collections[0].siteId).ToArray();
				if (competitors.Length > 0)
				{
					baseSiteName = competitors[0].name;
					baseSiteId = competitors[0].id;
				}
			}
			// The first report is always for the collection's own site, even with no collection,
			// in which case the name is empty and the ID is 0. The count is 1 plus the smaller of
			// the competitor count and maxCompetitors.
			var base_customReportRequest = baseSettings.Clone();
			base_customReportRequest.NameOverride = string.Format(sReportNameDynamic, baseSiteName);
			base_customReportRequest.CompetitorId = baseSiteId;
			lstReports.Add(base_customReportRequest);

			// only enabled competitors
			SeoCompetitor[] competitorList = seoSettings.EnabledCompetitors;
			if (collections.Length > 0)
			{
				// A matching collection limits the reports to its own competitor IDs.
				competitorList = competitorList.Where(c => collections[0].competitorIds.Contains(c.id)).ToArray();
			}

			for (int i = 0; i < competitorList.Length && i < seoSettings.maxCompetitors; i++)
			{
				var customReportRequest = baseSettings.Clone();
				customReportRequest.CompetitorId = competitorList[i].id;
				customReportRequest.NameOverride = string.Format(sReportNameDynamic, competitorList[i].name);
				lstReports.Add(customReportRequest);
			}

			return lstReports.ToArray();
		}

		private static ReportSettings[] GetCompetitiveVisibilityReportSettings(ReportSettings baseSettings, ConfigUser user, ConfigSite site)
		{
			var seoSettings = ServiceCommunication.GetSeoSettings(site.ID);
			var searchEngines = ServiceCommunication.GetSeoSearchEngines(site.ServerID);
			var lookupSearchEngines = new Dictionary<int, SeoSearchEngine>();
			foreach (SeoSearchEngine searchEngine in searchEngines)
			{
				lookupSearchEngines[searchEngine.id] = searchEngine;
			}
			var sReportNameDynamic = GlobalStrings.ReportItem_SeoCompetitiveVisibilityDynamic;

			var lstReports = new List<ReportSettings>();


			// Reports follow the order of EnabledSearchEngineIds. Enabled IDs the server does not
			// list are skipped.
			foreach (int searchEngineId in seoSettings.EnabledSearchEngineIds)
			{
				SeoSearchEngine searchEngine;
				if (lookupSearchEngines.TryGetValue(searchEngineId, out searchEngine))
				{
					var customReportRequest = baseSettings.Clone();
					customReportRequest.SeoSearchEngineId = searchEngineId;
					customReportRequest.NameOverride = string.Format(sReportNameDynamic, searchEngine.name);
					lstReports.Add(customReportRequest);
				}
			}

			return lstReports.ToArray();
		}

		private static ReportSettings[] GetVisibilityTrendReportSettings(ReportSettings baseSettings, ConfigUser user, ConfigSite site)
		{
			var seoSettings = ServiceCommunication.GetSeoSettings(site.ID);
			var searchEngines = ServiceCommunication.GetSeoSearchEngines(site.ServerID);
			var lookupSearchEngines = new Dictionary<int, SeoSearchEngine>();
			foreach (SeoSearchEngine searchEngine in searchEngines)
			{
				lookupSearchEngines[searchEngine.id] = searchEngine;
			}

			var selectedCompetitor = GetSelectedSeoCompetitor(seoSettings, baseSettings.CompetitorId) ?? new SeoCompetitor { id = 0, name = "" };
			var lstReports = new List<ReportSettings>();

			foreach (int searchEngineId in seoSettings.EnabledSearchEngineIds)
			{
				SeoSearchEngine searchEngine;
				if (lookupSearchEngines.TryGetValue(searchEngineId, out searchEngine))
				{
					var customReportRequest = baseSettings.Clone();
					customReportRequest.CompetitorId = selectedCompetitor.id;
					customReportRequest.SeoSearchEngineId = searchEngine.id;
					customReportRequest.CompetitorName = selectedCompetitor.name;
					customReportRequest.SearchEngineName = searchEngine.name;
					customReportRequest.SeoMaxRanking = seoSettings.maxRankingToRetrieve;
					// As with keyword trends, a fresh header dictionary per report keeps the
					// clones from sharing edits.
					customReportRequest.ColumnHeaderOverrideDict = new Dictionary<int, string>();
					customReportRequest.ColumnHeaderOverrideDict[0] = GetGroupByHeaderText(customReportRequest.GroupBy);
					customReportRequest.ColumnHeaderOverrideDict[2] = selectedCompetitor.name;
					lstReports.Add(customReportRequest);
				}
			}

			return lstReports.ToArray();
		}

		private static ReportSettings[] GetCompetitivePageRankReportSettings(ReportSettings baseSettings, ConfigUser user)
		{
			var lstReports = new List<ReportSettings>();
			// This always yields exactly one report, unchanged from the base settings.
			var customReportRequest = baseSettings.Clone();
			lstReports.Add(customReportRequest);

			return lstReports.ToArray();
		}

		private static ReportSettings[] GetPageRankTrendReportSettings(ReportSettings baseSettings, ConfigUser user, ConfigSite site)
		{
			var seoSettings = ServiceCommunication.GetSeoSettings(site.ID);
			var selectedCompetitor = GetSelectedSeoCompetitor(seoSettings, baseSettings.CompetitorId) ?? new SeoCompetitor { id = 0, name = "" };

			var lstReports = new List<ReportSettings>();
			var customReportRequest = baseSettings.Clone();
			// Page-rank trends always use this fixed engine ID, whatever engine the request named.
			const int PAGE_RANK_SEO_SEARCH_ENGINE_ID = 1;
			customReportRequest.SeoSearchEngineId = PAGE_RANK_SEO_SEARCH_ENGINE_ID;
			customReportRequest.CompetitorName = selectedCompetitor.name;
			lstReports.Add(customReportRequest);

			return lstReports.ToArray();
		}

		private static RalveLia.Config.SEO.SeoCompetitor GetSelectedSeoCompetitor(RalveLia.Config.ConfigSeoSettings seoSettings, int competitorId)
		{
			RalveLia.Config.SEO.SeoCompetitor selectedCompetitor = null;
			try
			{
				// Single throws when there are zero or several matches. The catch turns both cases
				// into null, and so does an ID of 0.
				selectedCompetitor = seoSettings.EnabledCompetitors.Single(c => c.id == competitorId);
			}
			catch { }

			return selectedCompetitor;
		}

		private static RalveLia.Config.SEO.SeoSearchEngine GetSelectedSeoSearchEngine(int searchEngineId, int serverId)
		{
			var searchEngines = ServiceCommunication.GetSeoSearchEngines(serverId);
			RalveLia.Config.SEO.SeoSearchEngine selectedSearchEngine = null;
			try
			{
				// An ID that is missing or duplicated returns null in the same way.
				selectedSearchEngine = searchEngines.Single(s => s.id == searchEngineId);
			}
			catch { }

			return selectedSearchEngine;
		}

		private static string GetGroupByHeaderText(string groupByText)
		{
			// The match is case-insensitive. Any other value, including an empty one, falls back
			// to the date header.
			switch (groupByText.ToLowerInvariant())
			{
				case "daily":
					return GlobalStrings.Date;
				case "weekly":
					return GlobalStrings.Week;
				case "monthly":
					return GlobalStrings.Month;
				case "quarterly":
					return GlobalStrings.Quarter;
			}

			return GlobalStrings.Date;
		}

		/// <summary>
		/// Returns a set of report settings generated from any custom report request.
		/// </summary>
		/// <param name="customReport"></param>
		/// <param name="baseSettings"></param>
		/// <param name="user"></param>
		/// <param name="site"></param>
		/// <returns></returns>
		public static ReportSettings[] GetReportSettings(CustomReport customReport, ReportSettings baseSettings, ConfigUser user, ConfigSite site, bool isEmailReport = false)
		{
			var lstReports = new List<ReportSettings>();

			// Get user time zone so that the custom report can properly calculate the supported date range types
			var configSiteSettings = ConfigSiteSettings.GetOne(site.ID);

			foreach (var customReportItem in customReport.reportItems)
			{
				// Each item starts from its own copy of the base settings, so changes made for one
				// item never reach the next item or the caller's object.
				var reportSettings = baseSettings.Clone();

				// Items with an empty report ID are skipped and add nothing to the result.
				if (customReportItem.reportId.Length > 0)
				{
					reportSettings.ReportItemId = customReportItem.reportId;

					// The dates are written straight into the clone's StartDate and StopDate
					// fields through out parameters. The site's time zone index decides where
					// relative ranges begin and end.
					ReportRequest.GetDateRange(customReportItem.dateRangeType, configSiteSettings.TimeZoneIndex, out reportSettings.StartDate, out reportSettings.StopDate, isEmailReport);

					// Determine the filter
					var filterset = "";
					if (customReportItem.filterSetGuid.HasValue())
					{
						filterset = customReportItem.filterSetGuid;
					}

					// A filter set is applied only when the item names one. If the user has no
					// matching set and no default, the filters already on the base settings stay
					// in place.
					if (filterset.HasValue())
					{
						FilterSet requestFilterSet = user.GetFilterSetWithDefault(filterset);
						if (requestFilterSet != null)
						{
							reportSettings.Filters = requestFilterSet.GetFilterString();
							reportSettings.FilterSetName = requestFilterSet.name;
						}
					}

					reportSettings.NameOverride = customReportItem.friendlyName;
					reportSettings.InteractiveFileName = customReportItem.dataMiningQuery;

					RalveLia.Config.V3.ReportItem requestedReportItem = null;
					requestedReportItem = Files.ConfigFileLoader.ReportConfig.GetReportItem(customReportItem.reportId);

					// An item whose report ID is not in the report configuration produces no
					// report at all.
					if (requestedReportItem != null)
					{
						// The report item's defaults are applied first and the request's own
						// values second, so the request's choices win. Swapping these two calls
						// would make the configured defaults overwrite the user's choices.
						SetReportSettingsChartOptions(reportSettings, requestedReportItem);
						SetReportSettingsChartOptions(reportSettings, customReportItem);

						// One SEO item can expand into zero, one or many reports. Non-SEO items
						// always give exactly one.
						if (HelperClasses.Utility.SeoReportHelper.IsSeoReport(customReportItem.reportId))
						{
							// The SEO fields must be set before the expansion, because every
							// expanded report is cloned from these settings.
							SetSeoReportSettings(reportSettings, customReportItem, user, site);
							var seoReports = GetSeoReportSettings(reportSettings, user, site);
							lstReports.AddRange(seoReports);
						}
						else
						{
							lstReports.Add(reportSettings);
						}
					}
				}
			}

			return lstReports.ToArray();
		}

		/// <summary>
		/// This only changes the settings it is given. It must run before the settings are expanded
		/// into per-engine, per-keyword or per-competitor reports.
		/// </summary>
		private static void SetSeoReportSettings(ReportSettings baseReportSettings, CustomReportRequest customReportItem, ConfigUser user, ConfigSite site)
		{
			var seoReportDisplayProperties = HelperClasses.Utility.SeoReportHelper.GetSeoReportControlVisibility(customReportItem.reportId);

			if (!seoReportDisplayProperties.ShowDateRange)
			{
				baseReportSettings.StartDate = baseReportSettings.StopDate; // set the start date to the same day as end date for spot check reports (since seo spot checks don't need to know about date ranges and single reports need to get data from one day only since that is how they are stored in the database)
			}

			baseReportSettings.IsSeo = true;
			baseReportSettings.SeoCollectionGuid = customReportItem.seoCollectionGuid;
			// The IDs are copied even when they are zero or below. Only the display names below
			// are skipped for values that are not positive.
			baseReportSettings.CompetitorId = customReportItem.seoCompetitorId;
			baseReportSettings.SeoSearchEngineId = customReportItem.seoSearchEngineId;
			baseReportSettings.KeywordId = customReportItem.seoKeywordId;
			baseReportSettings.GroupBy = customReportItem.groupBy;

			// get name of connected entities
			var seoSettings = ServiceCommunication.GetSeoSettings(user.SiteID);
			var searchEngines = ServiceCommunication.GetSeoSearchEngines(site.ServerID);
			// If no SEO settings are returned, the names keep their earlier values, which are
			// empty on a fresh clone.
			if (seoSettings != null)
			{
				if (customReportItem.seoCompetitorId > 0)
				{
					baseReportSettings.CompetitorName = ReportHelper.GetSeoCompetitorName(customReportItem.seoCompetitorId, seoSettings);
				}
				if (customReportItem.seoSearchEngineId > 0)
				{
					baseReportSettings.SearchEngineName = ReportHelper.GetSeoSearchEngineName(customReportItem.seoSearchEngineId, seoSettings, searchEngines);
				}
				if (customReportItem.seoKeywordId > 0)
				{
					baseReportSettings.KeywordText = ReportHelper.GetSeoKeywordText(customReportItem.seoKeywordId, seoSettings);
				}
			}
		}

		/// <summary>
		/// This replaces OrderBy, ChartType and ChartYVals outright with the item's defaults.
		/// ChartYColumns is split on commas, so "Hits,Visits" gives two values.
		/// </summary>
		private static void SetReportSettingsChartOptions(ReportSettings reportSettings, RalveLia.Config.V3.ReportItem reportItem)
		{
			reportSettings.OrderBy = reportItem.DefaultSort;
			reportSettings.ChartType = reportItem.ChartRenderInfo;

			string[] chartYValues = reportItem.ChartYColumns.Split(',');
			reportSettings.ChartYVals = chartYValues.ToList<string>();
		}

		private static void SetReportSettingsChartOptions(ReportSettings reportSettings, ReportRequest reportRequest)
		{
			// The default Y values are dropped when defaults are turned off, or when either chart
			// value is given. Giving only chartValue1 therefore leaves a single series, not the
			// defaults plus one.
			if (!reportRequest.useReportItemDefaults || reportRequest.chartValue1.HasValue() || reportRequest.chartValue2.HasValue())
			{
				reportSettings.ChartYVals.Clear();
			}

			// Duplicates are checked case-insensitively, so "hits" is not added next to "Hits".
			if (reportRequest.chartValue1.HasValue() && !reportSettings.ChartYVals.Contains(reportRequest.chartValue1, StringComparer.OrdinalIgnoreCase))
			{
				reportSettings.ChartYVals.Add(reportRequest.chartValue1);
			}

			if (reportRequest.chartValue2.HasValue() && !reportSettings.ChartYVals.Contains(reportRequest.chartValue2, StringComparer.OrdinalIgnoreCase))
			{
				reportSettings.ChartYVals.Add(reportRequest.chartValue2);
			}

			if (reportRequest.chartType.HasValue())
			{
				reportSettings.ChartType = reportRequest.chartType;
			}

			if (reportRequest.sortBy.HasValue())
			{
				reportSettings.OrderBy = reportRequest.sortBy;
			}

			// MaxRows is always overwritten, even when rowCount is zero.
			reportSettings.MaxRows = reportRequest.rowCount;

			// An empty groupBy keeps the value already in place rather than clearing it.
			if (reportRequest.groupBy.HasValue())
			{
				reportSettings.GroupBy = reportRequest.groupBy;
			}
		}

	}
}
