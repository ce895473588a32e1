using System;
using System.Collections.Generic;
using System.Web;
using RalveLia.Config;
using System.Data;
using RalveLia.Config.Remoting.Interfaces; using RalveLia.Config.Remoting.POCO;
using EvbeDex.Common;
using RalveLia.Config.V3;
using System.Web.DataVisualization.Charting;
using urlParams = SSWeb.HelperClasses.URLHelper.QueryStringNames;
using System.Linq;
using Telerik.Web.UI;


namespace SSWeb.HelperClasses
{
    /// <summary>
    /// Every member is static and shares one lock across all sessions, so session access from
    /// different users is serialized too.
    /// </summary>
    public class ReportHelper
    {
        /// <summary>
        /// This class is used to save report var data
        /// </summary>
        [Serializable]
        public class SerializableReportVars
        {
            /// <summary>
            /// Gets or sets the id of the parent report, this is used to store and new report vars created under it
            /// </summary>
            public string ReportItemID { get; set; }

            /// <summary>
            /// Gets or sets the report vars for this specific parent report.
            /// </summary>
            public Dictionary<string, object> Vars { get; set; }

            /// <summary>
            /// Initializes a new instance of the SerializableReportVars class.
            /// This is the default constructor.
            /// Initializes the Vars collection with a new dictionary.
            /// </summary>
            public SerializableReportVars()
            {
                // Vars starts out as an empty dictionary so callers can add to it without first
                // checking for null.
                Vars = new Dictionary<string, object>();
            }
        }

        /// <summary>
        /// This is just a simple object to lock on during any method involving the session so only one thead is ever checking/modifying
        /// a particular session var at a time.
        /// </summary>
        private static Object ReportHelperLocker = new Object();

        /// <summary>
        /// Gets the list of SerializableReportVars from the session for the specified parent report.  If none exists, a new
        /// list is stored in the session and returned.
        /// </summary>
        /// <param name="parentReportID">The parent report we're collecting report variables for.</param>
        /// <returns>The list of report variables for the parent report</returns>
        public static List<SerializableReportVars> GetLastUsedReportVars(string parentReportID)
        {
            // Outside a request there is no session, so a fresh list is returned that is never
            // kept.
            if (HttpContext.Current == null)
                return new List<SerializableReportVars>();

            List<SerializableReportVars> reportVarsForReport = null;
            // The read and the store happen under one lock so two requests on the same session
            // cannot each create a list and have one overwrite the other.
            lock (ReportHelperLocker)
            {
                // Each parent report gets its own session entry, keyed by its id plus
                // "_reportvars"; a parent id of "Sales" is stored under "Sales_reportvars".
                reportVarsForReport = HttpContext.Current.Session[parentReportID + "_reportvars"] as List<SerializableReportVars>;
                if (reportVarsForReport == null)
                {
                    reportVarsForReport = new List<SerializableReportVars>();
                    HttpContext.Current.Session[parentReportID + "_reportvars"] = reportVarsForReport;
                }
            }

            // The list that is returned is the one held in the session, so entries added to it by
            // the caller are kept for later requests without being stored again.
            return reportVarsForReport;
        }

        /// <summary>
        /// Gets the favorite report info for the specified user by the specified report guid
        /// </summary>
        /// <param name="guid">The report guid</param>
        /// <param name="user">The user</param>
        /// <returns>Returns a FavoriteReportRequest object</returns>
        public static FavoriteReportRequest GetFavoriteReport(string guid, ConfigUser user)
        {
            // The loop runs over a copy of the user's favorites, so it does not walk the user's
            // own collection directly.
            List<FavoriteReportRequest> reports = new List<FavoriteReportRequest>(user.FavoriteReports);
            foreach (FavoriteReportRequest report in reports)
            {
                // Guids are compared as exact, case-sensitive strings, and the first match wins.
                if (report.guid == guid)
                    return report;
            }
            return null;
        }

        /// <summary>
        /// Gets the custom report info for the specified user by the specified report guid
        /// </summary>
        /// <param name="guid">The report guid</param>
        /// <param name="user">The user</param>
        /// <returns>Returns a CustomReport object</returns>
        public static CustomReport GetCustomReport(string guid, ConfigUser user)
        {
            // The loop runs over a copy of the user's custom reports, so it does not walk the
            // user's own collection directly.
            List<CustomReport> reports = new List<CustomReport>(user.CustomReports);
            foreach (CustomReport report in reports)
            {
                if (report.guid == guid)
                    return report;
            }
            return null;
        }

        /// <summary>
        /// Gets the report title (used in the web reports) for the specified report and user.
        /// Especially useful for favorites and custom reports.
        /// </summary>
        /// <param name="reportType">The type of report to get the title for</param>
        /// <param name="reportID">The identifier of the report to get the title for</param>
        /// <param name="user">The user to whom the report belongs</param>
        /// <returns>The report title, or an empty string if it cannot be determined</returns>
        public static string GetReportTitle(ReportTypes reportType, string reportID, ConfigUser user)
        {
            string reportTitle = "";

            // A lookup that finds nothing returns null, and reading its title then throws; the
            // empty catch turns that, and any other failure, into the empty title.
            try
            {
                switch (reportType)
                {
                    // Interactive reports share one fixed title resource, so reportID and user are
                    // not used here.
                    case ReportTypes.Interactive:
                        reportTitle = ResourceManager.GetGlobalResourceString("@ReportMenu_DataMining");
                        break;
                    case ReportTypes.Favorite:
                        FavoriteReportRequest favR = GetFavoriteReport(reportID, user);
                        // A favorite that is not found leaves GetFavoriteReport returning null,
                        // which ends up as an empty title.
                        reportTitle = favR.friendlyName;
                        break;
                    case ReportTypes.ReportItem:
                        ReportItem reportItem = Global.ReportConfig.GetReportItem(reportID);
                        reportTitle = ResourceManager.GetGlobalResourceString(reportItem.TitleResourceName);
                        break;
                    case ReportTypes.Custom:
                        CustomReport customR = GetCustomReport(reportID, user);
                        reportTitle = customR.name;
                        break;
                    case ReportTypes.Standard:
                        StandardReport standardReport = Global.ReportConfig.GetStandardReport(reportID);
                        reportTitle = ResourceManager.GetGlobalResourceString(standardReport.TitleResourceName);
                        break;
                    // Any report type not listed here gets the empty title, the same as a failed
                    // lookup.
                    default:
                        reportTitle = "";
                        break;
                }
            }
            catch
            {
            }

            return reportTitle;
        }

        /// <summary>
        /// Gets the name of the specified SEO Competitor for a specific site
        /// </summary>
        /// <param name="competitorId" > the id of compeitor</param>
        /// <param name="siteSeoSettings" > the SEO settings for a site</param>
        /// <returns>A string representing the name of an SEO competitor</returns>
        public static string GetSeoCompetitorName(int competitorId, ConfigSeoSettings siteSeoSettings)
        {
            string name = "";

            try
            {
                // If several competitors share the id, the first one in the list is used; null
                // settings or a null list give an empty name.
                var competitors = siteSeoSettings.competitors
                    .Where(c => c.id == competitorId)
                    .ToArray();

                if (competitors.Length > 0)
                    name = competitors[0].name;
            }
            catch
            {

            }
            return name;
        }

        /// <summary>
        /// Gets the name of the specified SEO Search Engine
        /// </summary>
        /// <param name="searchEngineId" > the id of Search Engine</param>
        /// <param name="siteSeoSettings" > the SEO settings for a site</param>
        /// <param name="searchEngines" >the search engines list</param>
        /// <returns>A string representing the name of an SEO search engine</returns>
        public static string GetSeoSearchEngineName(int searchEngineId, ConfigSeoSettings siteSeoSettings, SeoSearchEngine[] searchEngines)
        {
            string name = "";
            // A null settings object, a null list of enabled ids or a null engine array throws
            // here and is returned as the empty name.
            try
            {
                // Only engines enabled in the site's settings can be named; an id that exists but
                // is disabled returns an empty string.
                var seoSearchengines = searchEngines
                    .Where(s => siteSeoSettings.EnabledSearchEngineIds.Contains(s.id))
                    .ToArray();

                var searchengines = seoSearchengines
                    .Where(s => s.id == searchEngineId)
                    .ToArray();

                if (searchengines.Length > 0)
                    name = searchengines[0].name;
            }
            catch
            {
            }

            return name;
        }

        /// <summary>
        /// Gets the name of the specified SEO Keyword
        /// </summary>
        /// <param name="keywordId" > the id of Keyword</param>
        /// <param name="siteSeoSettings" > the SEO settings for a site</param>
        /// <returns>A string representing the search phrase of an SEO keyword</returns>
        public static string GetSeoKeywordText(int keywordId, ConfigSeoSettings siteSeoSettings)
        {
            string name = "";

            try
            {
                // Keywords are matched by id alone and the first match's search phrase is
                // returned; null settings or a null list give an empty string.
                var keywords = siteSeoSettings.keywords
                    .Where(k => k.id == keywordId)
                    .ToArray();
                if (keywords.Length > 0)
                    name = keywords[0].searchPhrase;
            }
            catch
            {

            }
            return name;
        }


    }
}
