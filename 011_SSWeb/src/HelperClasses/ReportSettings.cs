/*
 * Builds the per-report option objects used to render standard, custom and SEO reports. A
 * ReportSettings instance carries one report's id, date range, sorting, chart, filter and SEO
 * selections. The static builders start from a base instance, call Clone for each report to
 * produce, and then overwrite the fields that differ. The entry points are the two
 * GetReportSettings overloads. For SEO report ids, the custom-report overload fills the SEO fields
 * through SetSeoReportSettings and then hands the result to GetSeoReportSettings. That method fans
 * one request out into one settings object per search engine, keyword or competitor, using the
 * site's SEO configuration fetched through ServiceCommunication.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Web;
using System.Xml.Serialization;
using RalveLia.Config;
using RalveLia.Config.V3;
using EvbeDex.Common;
using SSWeb.HelperClasses.Utility;

namespace SSWeb.HelperClasses
{
    public class ReportSettings
    {
        /// <summary>
        /// Set from the standard or custom report item, or from a favorite report's id.
        /// GetSeoReportSettings compares it in lower case, so its casing does not affect SEO
        /// dispatch.
        /// </summary>
        public string reportItemId = "";
        /// <summary>
        /// Both dates start as the construction time. The custom-report builder passes them by ref
        /// to ReportRequest.GetDateRange unless the report locks its date range, and
        /// SetSeoReportSettings can collapse startDate onto stopDate.
        /// </summary>
        public DateTime startDate = DateTime.Now;
        public DateTime stopDate = DateTime.Now;
        public string orderBy = "";
        /// <summary>
        /// Replaced by the request's rowCount in SetReportSettingsChartOptions, and forced to 0
        /// before any SEO fan-out.
        /// </summary>
        public int maxRows = 0;
        public int minRows = 0;
        /// <summary>
        /// Keeps "BAR" only until a config report item supplies ChartRenderInfo or a request
        /// supplies a non-empty chartType.
        /// </summary>
        public string chartType = "BAR";
        /// <summary>
        /// chartYVal1 and chartYVal2 hold the first and second entries of the comma-separated
        /// ChartYColumns, unless a request overrides them.
        /// </summary>
        public string chartYVal1 = "";
        public string chartYVal2 = "";
        public int chartColorOverride = 0;
        /// <summary>
        /// GetGroupByHeaderText matches this case-insensitively against daily, weekly, monthly and
        /// quarterly to pick the first column header of the trend reports.
        /// </summary>
        public string GroupBy = "";
        /// <summary>
        /// Size is a struct, so Clone gives each copy its own dimensions.
        /// </summary>
        public Size chartDimensions = new Size(620, 210);
        public bool allowPointColors = true;
        public bool ForceNaming = false;
        public bool HideFooters = false;
        public bool HideHeaders = false;
        public ReportDeliveryFormat deliveryFormat = ReportDeliveryFormat.htm;
        /// <summary>
        /// Display name for one report; the SEO builders fill it by formatting a resource string
        /// with an engine, site, competitor or keyword name.
        /// </summary>
        public string nameOverride = "";
        public string Filters = "";
        public string FilterSetName = "";
        public string SpiderFilter = "";
        public bool DateRangeHasBeenOveridden = false;
        public string ReportIDForHelp = string.Empty;
        public bool IsInteractive = false;
        public string InteractiveFileName = "";
        /// <summary>
        /// Set to true only by SetSeoReportSettings, for custom-report items that SeoReportHelper
        /// recognizes as SEO reports.
        /// </summary>
        public bool IsSeo = false;
        /// <summary>
        /// Holds 0 when the trend builders find no matching enabled competitor, or when the
        /// visibility builder finds no matching collection site.
        /// </summary>
        public int CompetitorId = 0;
        public int KeywordId = 0;
        public int SeoSearchEngineId = 0;
        public string SeoCollectionGuid = "";
        /// <summary>
        /// Starts at 100; the trend builders replace it with the site's maxRankingToRetrieve.
        /// </summary>
        public int SeoMaxRanking = 100;
        public string CompetitorName = "";
        public string SearchEngineName = "";
        public string KeywordText = "";

        /// <summary>
        /// Maps a column index to replacement header text; it is null unless a trend builder fills
        /// index 0 with the group-by header and index 2 with the competitor name.
        /// </summary>
        public Dictionary<int, string> columnHeaderOverrideDict;

        public string ServerName = "";
        public int serverId = 0;

        /// <summary>
        /// Copies the fields member by member. DateTime and Size are copied by value and strings
        /// are immutable, but the dictionary reference is shared, so clones point at the same
        /// columnHeaderOverrideDict. This is why the trend builders assign a new dictionary to each
        /// clone before writing headers, instead of writing into the shared one.
        /// </summary>
        public ReportSettings Clone()
        {
            return new ReportSettings
            {
                reportItemId = this.reportItemId,
                startDate = this.startDate,
                stopDate = this.stopDate,
                maxRows = this.maxRows,
                minRows = this.minRows,
                orderBy = this.orderBy,
                chartType = this.chartType,
                chartYVal1 = this.chartYVal1,
                chartYVal2 = this.chartYVal2,
                chartColorOverride = this.chartColorOverride,
                GroupBy = this.GroupBy,
                chartDimensions = this.chartDimensions,
                nameOverride = this.nameOverride,
                ForceNaming = this.ForceNaming,
                HideFooters = this.HideFooters,
                HideHeaders = this.HideHeaders,
                deliveryFormat = this.deliveryFormat,
                Filters = this.Filters,
                FilterSetName = this.FilterSetName,
                SpiderFilter = this.SpiderFilter,
                DateRangeHasBeenOveridden = this.DateRangeHasBeenOveridden,
                ReportIDForHelp = this.ReportIDForHelp,
                InteractiveFileName = this.InteractiveFileName,
                IsInteractive = this.IsInteractive,
                IsSeo = this.IsSeo,
                CompetitorId = this.CompetitorId,
                KeywordId = this.KeywordId,
                SeoSearchEngineId = this.SeoSearchEngineId,
                SeoCollectionGuid = this.SeoCollectionGuid,
                SeoMaxRanking = this.SeoMaxRanking,
                CompetitorName = this.CompetitorName,
                SearchEngineName = this.SearchEngineName,
                KeywordText = this.KeywordText,
                columnHeaderOverrideDict = this.columnHeaderOverrideDict,
                ServerName = this.ServerName,
                serverId = this.serverId
            };
        }

        /// <summary>
        /// Picks the fan-out builder from the lower-cased reportItemId. An unknown id returns an
        /// empty array, so the custom-report path then adds no settings at all for that item.
        /// </summary>
        public static ReportSettings[] GetSeoReportSettings(ReportSettings baseSettings, ConfigUser user, ConfigSite site)
        {
            // This writes to the caller's object before any clone is made, so every returned copy
            // carries maxRows 0, and so does baseSettings itself afterwards.
            baseSettings.maxRows = 0;
            switch (baseSettings.reportItemId.ToLowerInvariant())
            {
                case "seo_searchenginerankings":
                    return GetSearchEngineRankingsReportSettings(baseSettings, user, site);
                case "seo_keywordrankings":
                    return GetKeywordRankingsReportSettings(baseSettings, user, site);
                case "seo_competitiverankings":
                    return GetCompetitiveRankingsReportSettings(baseSettings, user, site);
                case "seo_keywordrankingtrends":
                    return GetKeywordRankingsTrendReportSettings(baseSettings, user, site);
                case "seo_visibility":
                    return GetVisibilityReportSettings(baseSettings, user, site);
                case "seo_competitivevisibility":
                    return GetCompetitiveVisibilityReportSettings(baseSettings, user, site);
                case "seo_visibilitytrends":
                    return GetVisibilityTrendReportSettings(baseSettings, user, site);
                case "seo_competitivepagerank":
                    return GetCompetitivePageRankReportSettings(baseSettings, user);
                case "seo_pageranktrends":
                    return GetPageRankTrendReportSettings(baseSettings, user, site);
                default:
                    return new ReportSettings[0];
            }
        }

        /// <summary>
        /// Produces one settings object per search engine that is both in the server's engine list
        /// and in the site's EnabledSearchEngineIds. The output follows the order of the server
        /// list, and only SeoSearchEngineId and the name differ between copies.
        /// </summary>
        public static ReportSettings[] GetSearchEngineRankingsReportSettings(ReportSettings baseSettings, ConfigUser user, ConfigSite site)
        {
            ConfigSeoSettings seoSettings = ServiceCommunication.GetSeoSettings(user.SiteID);
            string nameFormat = ResourceManager.GetGlobalResourceString("@ReportItem_SeoSearchEngineRankingsDynamic");
            List<ReportSettings> reportSettings = new List<ReportSettings>();

            SeoSearchEngine[] searchEngines = ServiceCommunication.GetSeoSearchEngines(site.ServerID);
            searchEngines = searchEngines.Where(s => seoSettings.EnabledSearchEngineIds.Contains(s.id)).ToArray();
            foreach (var searchEngine in searchEngines)
            {
                ReportSettings curReportSetting = baseSettings.Clone();
                curReportSetting.SeoSearchEngineId = searchEngine.id;
                curReportSetting.nameOverride = String.Format(nameFormat, searchEngine.name);
                reportSettings.Add(curReportSetting);
            }

            return reportSettings.ToArray();
        }

        /// <summary>
        /// Produces one settings object per enabled keyword, optionally narrowed to a collection
        /// and capped at maxKeywords. For example, with 5 matching keywords and maxKeywords 3,
        /// indices 0–2 produce 3 objects.
        /// </summary>
        public static ReportSettings[] GetKeywordRankingsReportSettings(ReportSettings baseSettings, ConfigUser user, ConfigSite site)
        {
            ConfigSeoSettings seoSettings = ServiceCommunication.GetSeoSettings(user.SiteID);

            string nameFormat = ResourceManager.GetGlobalResourceString("@ReportItem_SeoKeywordRankingsDynamic");

            List<ReportSettings> reportSettings = new List<ReportSettings>();

            // The title uses the site name unless CompetitorId matches an entry in the full
            // competitors list; that lookup does not check whether the competitor is enabled.
            string siteName = site.Name;
            SeoCompetitor[] competitorArr = seoSettings.competitors.Where(c => c.id == baseSettings.CompetitorId).ToArray();
            if (competitorArr.Length > 0)
                siteName = competitorArr[0].name;

            SeoKeyword[] keywords = seoSettings.EnabledKeywords;
            // The collection is chosen by guid. When no collection matches, every enabled keyword
            // is kept. When one matches, only keywords whose ids appear in its keywordIds remain.
            var collectionMatches = seoSettings.collections.Where(c => c.guid == baseSettings.SeoCollectionGuid).ToArray();
            if (collectionMatches.Length > 0)
            {
                keywords = keywords.Where(k => collectionMatches[0].keywordIds.Contains(k.id)).ToArray();
            }
            for (int i = 0; i < keywords.Length && i < seoSettings.maxKeywords; i++)
            {
                ReportSettings curReportSetting = baseSettings.Clone();
                curReportSetting.nameOverride = String.Format(nameFormat, siteName, keywords[i].searchPhrase);
                curReportSetting.KeywordId = keywords[i].id;
                curReportSetting.CompetitorId = baseSettings.CompetitorId;
                reportSettings.Add(curReportSetting);
            }

            return reportSettings.ToArray();
        }

        /// <summary>
        /// Produces one settings object per keyword for a single, already chosen search engine. The
        /// engine name comes from a linear scan and stays "" if no engine has the base
        /// SeoSearchEngineId.
        /// </summary>
        public static ReportSettings[] GetCompetitiveRankingsReportSettings(ReportSettings baseSettings, ConfigUser user, ConfigSite site)
        {
            ConfigSeoSettings seoSettings = ServiceCommunication.GetSeoSettings(user.SiteID);
            SeoSearchEngine[] searchEngines = ServiceCommunication.GetSeoSearchEngines(site.ServerID);

            string searchEnginename = "";
            foreach (var se in searchEngines)
            {
                if (se.id == baseSettings.SeoSearchEngineId)
                {
                    searchEnginename = se.name;
                    break;
                }
            }

            string nameFormat = ResourceManager.GetGlobalResourceString("@ReportItem_SeoCompetitiveRankingsDynamic");

            List<ReportSettings> reportSettings = new List<ReportSettings>();
            SeoKeyword[] keywords = seoSettings.EnabledKeywords;
            var collectionMatches = seoSettings.collections.Where(c => c.guid == baseSettings.SeoCollectionGuid).ToArray();
            if (collectionMatches.Length > 0)
            {
                keywords = keywords.Where(k => collectionMatches[0].keywordIds.Contains(k.id)).ToArray();
            }
            for (int i = 0; i < keywords.Length && i < seoSettings.maxKeywords; i++)
            {
                ReportSettings curReportSetting = baseSettings.Clone();
                curReportSetting.KeywordId = keywords[i].id;
                curReportSetting.SeoSearchEngineId = baseSettings.SeoSearchEngineId;
                curReportSetting.nameOverride = String.Format(nameFormat, searchEnginename, keywords[i].searchPhrase);
                reportSettings.Add(curReportSetting);
            }

            return reportSettings.ToArray();
        }

        /// <summary>
        /// Produces one settings object per keyword, capped at maxKeywords. Each copy carries its
        /// own search-engine, competitor and keyword names, the site's ranking cap and fresh header
        /// overrides.
        /// </summary>
        public static ReportSettings[] GetKeywordRankingsTrendReportSettings(ReportSettings baseSettings, ConfigUser user, ConfigSite site)
        {
            ConfigSeoSettings seoSettings = ServiceCommunication.GetSeoSettings(site.ID);

            // Makes a second fetch of the server's engine list inside the helper; a missing or
            // ambiguous id yields null, which is handled by the conditional when the name is read.
            SeoSearchEngine seoSearchEngine = GetSelectedSeoSearchEngine(baseSettings.SeoSearchEngineId, site.ServerID);
            SeoCompetitor competitor = GetSelectedSeoCompetitor(seoSettings, baseSettings.CompetitorId);
            // A placeholder with id 0 and an empty name lets the loop below read competitor.name
            // without null checks.
            if (competitor == null)
                competitor = new SeoCompetitor() { id = 0, name = "" };

            string nameFormat = ResourceManager.GetGlobalResourceString("@ReportItem_SeoKeywordRankingsTrendDynamic");

            List<ReportSettings> reportSettings = new List<ReportSettings>();

            SeoKeyword[] keywords = seoSettings.EnabledKeywords;
            var collectionMatches = seoSettings.collections.Where(c => c.guid == baseSettings.SeoCollectionGuid).ToArray();
            if (collectionMatches.Length > 0)
            {
                keywords = keywords.Where(k => collectionMatches[0].keywordIds.Contains(k.id)).ToArray();
            }
            for (int i = 0; i < keywords.Length && i < seoSettings.maxKeywords; i++)
            {
                ReportSettings curReportSetting = baseSettings.Clone();
                curReportSetting.KeywordId = keywords[i].id;
                curReportSetting.CompetitorName = competitor.name;
                curReportSetting.KeywordText = keywords[i].searchPhrase;
                curReportSetting.SearchEngineName = seoSearchEngine != null ? seoSearchEngine.name : "";
                curReportSetting.SeoMaxRanking = seoSettings.maxRankingToRetrieve;
                // A new dictionary per clone keeps the copies from sharing and overwriting one
                // another's header texts.
                curReportSetting.columnHeaderOverrideDict = new Dictionary<int, string>();
                curReportSetting.columnHeaderOverrideDict[0] = GetGroupByHeaderText(curReportSetting.GroupBy);
                curReportSetting.columnHeaderOverrideDict[2] = competitor.name;
                curReportSetting.nameOverride = String.Format(nameFormat, keywords[i].searchPhrase);
                reportSettings.Add(curReportSetting);
            }

            return reportSettings.ToArray();
        }

        /// <summary>
        /// The first entry is for the collection's own site. It is found by looking up the
        /// collection's siteId in the competitors list. After it comes one entry per enabled
        /// competitor, narrowed to the collection's competitorIds and capped at maxCompetitors. For
        /// example, 4 matching competitors with maxCompetitors 2 give 1 + 2 = 3 objects.
        /// </summary>
        public static ReportSettings[] GetVisibilityReportSettings(ReportSettings baseSettings, ConfigUser user, ConfigSite site)
        {
            ConfigSeoSettings seoSettings = ServiceCommunication.GetSeoSettings(site.ID);

            string nameFormat = ResourceManager.GetGlobalResourceString("@ReportItem_SeoVisibilityDynamic");

            List<ReportSettings> reportSettings = new List<ReportSettings>();

            // These defaults remain when no collection matches, so the first entry then has
            // CompetitorId 0 and a name formatted with an empty site name.
            string siteName = "";
            int siteID = 0;
            var collectionMatches = seoSettings.collections.Where(c => c.guid == baseSettings.SeoCollectionGuid).ToArray();
            if (collectionMatches.Length > 0)
            {
                var siteArr = seoSettings.competitors.Where(c => c.id == collectionMatches[0].siteId).ToArray();
                if (siteArr.Length > 0)
                {
                    siteName = siteArr[0].name;
                    siteID = siteArr[0].id;
                }
            }

            ReportSettings curReportSetting = baseSettings.Clone();
            curReportSetting.nameOverride = String.Format(nameFormat, siteName);
            curReportSetting.CompetitorId = siteID;
            reportSettings.Add(curReportSetting);

            SeoCompetitor[] competitors = seoSettings.EnabledCompetitors;
            if (collectionMatches.Length > 0)
            {
                competitors = competitors.Where(c => collectionMatches[0].competitorIds.Contains(c.id)).ToArray();
            }
            for (int i = 0; i < competitors.Length && i < seoSettings.maxCompetitors; i++)
            {
                ReportSettings curReportSetting2 = baseSettings.Clone();
                curReportSetting2.CompetitorId = competitors[i].id;
                curReportSetting2.nameOverride = String.Format(nameFormat, competitors[i].name);
                reportSettings.Add(curReportSetting2);
            }

            return reportSettings.ToArray();
        }

        /// <summary>
        /// Produces one settings object per enabled search engine id that the server also lists.
        /// The output follows the order of EnabledSearchEngineIds, and enabled ids unknown to the
        /// server are skipped.
        /// </summary>
        public static ReportSettings[] GetCompetitiveVisibilityReportSettings(ReportSettings baseSettings, ConfigUser user, ConfigSite site)
        {
            ConfigSeoSettings seoSettings = ServiceCommunication.GetSeoSettings(site.ID);
            SeoSearchEngine[] searchEngines = ServiceCommunication.GetSeoSearchEngines(site.ServerID);
            Dictionary<int, SeoSearchEngine> searchEngineDictionary = new Dictionary<int, SeoSearchEngine>();
            foreach (var searchEngine in searchEngines)
            {
                // The indexer assignment means a repeated engine id keeps the last engine seen
                // instead of throwing.
                searchEngineDictionary[searchEngine.id] = searchEngine;
            }
            SeoSearchEngine tempSearchEngine;

            string nameFormat = ResourceManager.GetGlobalResourceString("@ReportItem_SeoCompetitiveVisibilityDynamic");

            List<ReportSettings> reportSettings = new List<ReportSettings>();
            foreach (int id in seoSettings.EnabledSearchEngineIds)
            {
                if (searchEngineDictionary.TryGetValue(id, out tempSearchEngine))
                {
                    ReportSettings curReportSetting = baseSettings.Clone();
                    curReportSetting.SeoSearchEngineId = id;
                    curReportSetting.nameOverride = String.Format(nameFormat, tempSearchEngine.name);
                    reportSettings.Add(curReportSetting);
                }
            }
            return reportSettings.ToArray();
        }

        /// <summary>
        /// Produces one trend settings object per enabled and server-known search engine, all for
        /// the same competitor. A competitor that is not enabled or not found falls back to id 0
        /// with an empty name.
        /// </summary>
        public static ReportSettings[] GetVisibilityTrendReportSettings(ReportSettings baseSettings, ConfigUser user, ConfigSite site)
        {
            ConfigSeoSettings seoSettings = ServiceCommunication.GetSeoSettings(site.ID);
            SeoSearchEngine[] searchEngines = ServiceCommunication.GetSeoSearchEngines(site.ServerID);
            Dictionary<int, SeoSearchEngine> searchEngineDictionary = new Dictionary<int, SeoSearchEngine>();
            foreach (var searchEngine in searchEngines)
            {
                searchEngineDictionary[searchEngine.id] = searchEngine;
            }
            
            SeoCompetitor competitor = GetSelectedSeoCompetitor(seoSettings, baseSettings.CompetitorId);
            if (competitor == null)
                competitor = new SeoCompetitor() { id = 0, name = "" };

            List<ReportSettings> reportSettings = new List<ReportSettings>();

            SeoSearchEngine curSearchEngine = null;
            foreach (int id in seoSettings.EnabledSearchEngineIds)
            {
                if (searchEngineDictionary.TryGetValue(id, out curSearchEngine))
                {
                    ReportSettings curReportSetting = baseSettings.Clone();
                    curReportSetting.CompetitorId = competitor.id;
                    curReportSetting.SeoSearchEngineId = curSearchEngine.id;
                    curReportSetting.CompetitorName = competitor.name;
                    curReportSetting.SearchEngineName = curSearchEngine.name;
                    curReportSetting.SeoMaxRanking = seoSettings.maxRankingToRetrieve;
                    curReportSetting.columnHeaderOverrideDict = new Dictionary<int, string>();
                    curReportSetting.columnHeaderOverrideDict[0] = GetGroupByHeaderText(curReportSetting.GroupBy);
                    curReportSetting.columnHeaderOverrideDict[2] = competitor.name;
                    reportSettings.Add(curReportSetting);
                }
            }
            return reportSettings.ToArray();
        }

        /// <summary>
        /// Returns a single unchanged copy, since this report needs no fan-out.
        /// </summary>
        public static ReportSettings[] GetCompetitivePageRankReportSettings(ReportSettings baseSettings, ConfigUser user)
        {
            return new[] { baseSettings.Clone() };
        }

        /// <summary>
        /// Produces a single copy with the competitor name filled in; the search engine id is
        /// always replaced with 1, whatever the base held.
        /// </summary>
        public static ReportSettings[] GetPageRankTrendReportSettings(ReportSettings baseSettings, ConfigUser user, ConfigSite site)
        {
            ConfigSeoSettings seoSettings = ServiceCommunication.GetSeoSettings(site.ID);
            SeoCompetitor competitor = GetSelectedSeoCompetitor(seoSettings, baseSettings.CompetitorId);
            if (competitor == null)
                competitor = new SeoCompetitor() { id = 0, name = "" };

            ReportSettings curReportSetting = baseSettings.Clone();
            curReportSetting.SeoSearchEngineId = 1;
            curReportSetting.CompetitorName = competitor.name;

            return new[] { curReportSetting };
        }

        /// <summary>
        /// Single throws both when no enabled competitor has the id and when several do, and the
        /// catch turns either case into null. Callers therefore receive null for missing and
        /// duplicate ids alike.
        /// </summary>
        private static SeoCompetitor GetSelectedSeoCompetitor(ConfigSeoSettings seoSettings, int competitorId)
        {
            SeoCompetitor selectedCompetitor = null;
            try
            {
                selectedCompetitor = seoSettings.EnabledCompetitors.Single(c => c.id == competitorId);
            }
            catch
            {
                selectedCompetitor = null;
            }
            return selectedCompetitor;
        }

        /// <summary>
        /// Fetches the server's engines and returns the one with the given id. It returns null when
        /// there is none or when there is more than one.
        /// </summary>
        private static SeoSearchEngine GetSelectedSeoSearchEngine(int searchEngineId, int serverId)
        {
            SeoSearchEngine[] availSearchEngines = ServiceCommunication.GetSeoSearchEngines(serverId);
            SeoSearchEngine seoSearchEngine = null;
            try
            {
                seoSearchEngine = availSearchEngines.Single(s => s.id == searchEngineId);
            }
            catch
            {
                seoSearchEngine = null;
            }
            return seoSearchEngine;
        }

        /// <summary>
        /// Returns the localized "Date" header for daily and for any unrecognized value. Weekly,
        /// monthly and quarterly get their own headers. A null groupByText throws at
        /// ToLowerInvariant.
        /// </summary>
        private static string GetGroupByHeaderText(string groupByText)
        {
            switch (groupByText.ToLowerInvariant())
            {
                case "daily":
                    return ResourceManager.GetGlobalResourceString("@Date");
                case "weekly":
                    return ResourceManager.GetGlobalResourceString("@Week");
                case "monthly":
                    return ResourceManager.GetGlobalResourceString("@Month");
                case "quarterly":
                    return ResourceManager.GetGlobalResourceString("@Quarter");
                default:
                    return ResourceManager.GetGlobalResourceString("@Date");
            }
        }

        /// <summary>
        /// Builds one settings object per standard report item, at the same index. All clones are
        /// created first, and then each is filled from its config report item. An unknown report id
        /// throws and aborts the whole call, so no partial array is returned.
        /// </summary>
        public static ReportSettings[] GetReportSettings(StandardReport standardReport, ReportSettings baseSettings, ConfigUser user)
        {
            ReportSettings[] reportSettings = new ReportSettings[standardReport.ReportItems.Length];
            for (int i = 0; i < reportSettings.Length; i++)
            {
                reportSettings[i] = baseSettings.Clone();
            }
            for (int i = 0; i < standardReport.ReportItems.Length; i++)
            {
                StandardReportItem currentReportItem = standardReport.ReportItems[i];
                RalveLia.Config.V3.ReportItem reportItem1 = null;
                reportItem1 = Global.ReportConfig.GetReportItem(currentReportItem.ReportItemID);
                if (reportItem1 == null)
                {
                    throw new Exception("Report not found: " + currentReportItem.ReportItemID);
                }
                reportSettings[i].reportItemId = currentReportItem.ReportItemID;
                reportSettings[i].orderBy = reportItem1.DefaultSort;
                reportSettings[i].chartType = reportItem1.ChartRenderInfo;
                // Split always returns at least one element, so chartYVal1 takes the first column.
                // For example, "Visits,Views" gives "Visits" and "Views", and "Visits" leaves
                // chartYVal2 at the base value.
                if (reportItem1.ChartYColumns.Split(',').Length >= 1)
                    reportSettings[i].chartYVal1 = reportItem1.ChartYColumns.Split(',')[0];
                if (reportItem1.ChartYColumns.Split(',').Length >= 2)
                    reportSettings[i].chartYVal2 = reportItem1.ChartYColumns.Split(',')[1];
            }
            return reportSettings;
        }

        /// <summary>
        /// Builds settings for each custom-report item in order. Non-SEO items add one object each,
        /// while SEO items add whatever GetSeoReportSettings returns, which can be many objects or
        /// none. The date range, the filter set and the chart options are resolved per item, in
        /// that order.
        /// </summary>
        public static ReportSettings[] GetReportSettings(CustomReport customReport, ReportSettings baseSettings, ConfigUser user, ConfigSite site)
        {
            List<ReportSettings> reportSettingsList = new List<ReportSettings>();
            for (int i = 0; i < customReport.reportItems.Length; i++)
            {
                ReportSettings reportSettings = baseSettings.Clone();
                CustomReportRequest currentReportItem = customReport.reportItems[i];
                FavoriteReportRequest favoriteReport = null;
                // A favorite reference wins over the item's own fields. It also writes the
                // favorite's dateRangeType and reportId back into the request object, so the
                // date-range and SEO checks below use the favorite's values.
                if (currentReportItem.favoriteReportGuid.Length > 0)
                {
                    favoriteReport = ReportHelper.GetFavoriteReport(currentReportItem.favoriteReportGuid, user);
                    currentReportItem.dateRangeType = favoriteReport.dateRangeType;
                    currentReportItem.reportId = favoriteReport.reportId;
                    reportSettings.IsInteractive = (favoriteReport.reportType.ToLowerInvariant() == "interactive");
                    reportSettings.reportItemId = favoriteReport.reportId;
                }
                else
                {
                    reportSettings.reportItemId = currentReportItem.reportId;
                }

                // The range is recomputed from the item's range type in the site's time zone
                // unless the custom report locks it; a locked report keeps the base dates.
                if (!customReport.lockDateRange)
                {
                    ConfigSiteSettings settings = ConfigSiteSettings.GetOne(site.ID);
                    ReportRequest.GetDateRange(currentReportItem.dateRangeType, settings.TimeZoneIndex, ref reportSettings.startDate, ref reportSettings.stopDate);
                }
                // The filter set is chosen by precedence: the favorite's set, then the item's own
                // set, then the report's default when lockFilterSet is on. For example, a favorite
                // set "A", an item set "B" and a locked default "C" resolve to "C".
                string filterSetGuid = "";
                if (favoriteReport != null)
                {
                    filterSetGuid = favoriteReport.filterSetGuid;
                }
                if (currentReportItem.filterSetGuid.HasValue())
                {
                    filterSetGuid = currentReportItem.filterSetGuid;
                }
                if (customReport.lockFilterSet)
                {
                    filterSetGuid = customReport.defaultFilterSetGuid;
                }
                if (filterSetGuid.HasValue())
                {
                    // If no filter set is found, Filters and FilterSetName keep whatever the base
                    // settings held.
                    FilterSet filterSet = user.GetFilterSetWithDefault(filterSetGuid);
                    if (filterSet != null)
                    {
                        reportSettings.Filters = filterSet.GetFilterString();
                        reportSettings.FilterSetName = filterSet.name;
                    }
                }
                reportSettings.nameOverride = currentReportItem.friendlyName;
                // The comparison is case-insensitive. The favorite branch only acts when a
                // favorite guid was resolved, so a "favorite" item without a guid keeps the base
                // chart options.
                if (currentReportItem.reportType.ToLower(CultureInfo.InvariantCulture) == "favorite")
                {
                    // favorite report specific settings
                    if (favoriteReport != null)
                    {
                        // An empty item friendly name falls back to the favorite's own name.
                        if (!reportSettings.nameOverride.HasValue())
                        {
                            reportSettings.nameOverride = favoriteReport.friendlyName;
                        }
                        // Interactive favorites take their chart options from the config report
                        // item, while other favorites take them from the saved request.
                        if (reportSettings.IsInteractive)
                        {
                            RalveLia.Config.V3.ReportItem reportItem1 = Global.ReportConfig.GetReportItem(favoriteReport.reportId);
                            reportSettings.ReportIDForHelp = favoriteReport.reportId;
                            reportSettings.InteractiveFileName = favoriteReport.interactiveFilePath;
                            SetReportSettingsChartOptions(reportSettings, reportItem1);
                        }
                        else
                        {
                            SetReportSettingsChartOptions(reportSettings, favoriteReport);
                        }
                    }
                }
                else
                {
                    // normal report specific settings
                    RalveLia.Config.V3.ReportItem reportItem2 = null;
                    reportItem2 = Global.ReportConfig.GetReportItem(currentReportItem.reportId);
                    if (reportItem2 == null)
                    {
                        throw new Exception("Report not found: " + currentReportItem.reportId);
                    }
                    // Order matters here: the config defaults are applied first, and then the
                    // item's non-empty request values override them.
                    SetReportSettingsChartOptions(reportSettings, reportItem2);
                    SetReportSettingsChartOptions(reportSettings, currentReportItem);
                }

                // The SEO fields must be set before the fan-out, because every clone made by
                // GetSeoReportSettings copies them from this object.
                if (SeoReportHelper.IsSeoReport(currentReportItem.reportId))
                {
                    SetSeoReportSettings(currentReportItem.reportId, reportSettings, currentReportItem, user, site);
                    ReportSettings[] seoReportSettingsArr = ReportSettings.GetSeoReportSettings(reportSettings, user, site);
                    reportSettingsList.AddRange(seoReportSettingsArr);
                }
                else
                {
                    reportSettingsList.Add(reportSettings);
                }
            }

            return reportSettingsList.ToArray();
        }

        /// <summary>
        /// Copies the SEO selections from the custom-report item into the settings and resolves
        /// display names for the selected competitor, search engine and keyword. It runs before
        /// GetSeoReportSettings clones the object.
        /// </summary>
        private static void SetSeoReportSettings(string reportId, ReportSettings baseReportSettings, CustomReportRequest customReportItem, ConfigUser user, ConfigSite site)
        {
            var visibility = SeoReportHelper.GetSeoReportControlVisibility(customReportItem.reportId);
            // For reports that hide the date range, setting start equal to stop reduces the range
            // to the single stop date.
            if(!visibility.showDateRange)
            {
                baseReportSettings.startDate = baseReportSettings.stopDate;
            }

            baseReportSettings.IsSeo = true;
            baseReportSettings.SeoCollectionGuid = customReportItem.seoCollectionGuid;
            baseReportSettings.CompetitorId = customReportItem.seoCompetitorId;
            baseReportSettings.SeoSearchEngineId = customReportItem.seoSearchEngineId;
            baseReportSettings.KeywordId = customReportItem.seoKeywordId;
            baseReportSettings.GroupBy = customReportItem.groupBy;
            ConfigSeoSettings seoSettings = null;
            SeoSearchEngine[] searchEngines = new SeoSearchEngine[0];
            if (seoSettings == null)
            {
                // Both the site's SEO settings and the server's engine list are fetched, because
                // the engine-name lookup needs both.
                seoSettings = ServiceCommunication.GetSeoSettings(user.SiteID);
                searchEngines = ServiceCommunication.GetSeoSearchEngines(site.ServerID);
            }

            // set seo names
            if (seoSettings != null)
            {
                // Names are resolved only for positive ids, so an id of 0 leaves the corresponding
                // name at its base value.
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
        /// Overwrites the sort order, chart type and both Y columns with the config report item's
        /// defaults. Both Y values are always replaced, and the second becomes "" when
        /// ChartYColumns has no comma.
        /// </summary>
        private static void SetReportSettingsChartOptions(ReportSettings reportSettings, RalveLia.Config.V3.ReportItem reportItem)
        {
            reportSettings.orderBy = reportItem.DefaultSort;
            reportSettings.chartType = reportItem.ChartRenderInfo;
            string[] chartYOptions = reportItem.ChartYColumns.Split(',');
            reportSettings.chartYVal1 = chartYOptions.Length > 0 ? chartYOptions[0] : "";
            reportSettings.chartYVal2 = chartYOptions.Length > 1 ? chartYOptions[1] : "";
        }

        /// <summary>
        /// Applies a saved or custom request on top of the current values, and only non-empty
        /// request strings replace existing ones.
        /// </summary>
        private static void SetReportSettingsChartOptions(ReportSettings reportSettings, ReportRequest reportRequest)
        {
            if (reportRequest.chartValue1.HasValue())
                reportSettings.chartYVal1 = reportRequest.chartValue1;
            if (reportRequest.chartValue2.HasValue())
                reportSettings.chartYVal2 = reportRequest.chartValue2;
            if (reportRequest.chartType.HasValue())
                reportSettings.chartType = reportRequest.chartType;
            if (reportRequest.sortBy.HasValue())
                reportSettings.orderBy = reportRequest.sortBy;
            // Unlike the string options, the row count is always copied, even when it is 0.
            reportSettings.maxRows = reportRequest.rowCount;
        }
    }
}
