/*
 * Classifies SEO report ids and decides which filter controls a report page shows. IsSeoReport
 * accepts nine ids, RequiresSeoKeywords accepts four of them, and RequiresSeoEngine gives the same
 * answer as IsSeoReport. GetSeoReportControlVisibility starts with every flag false and switches
 * on the lower-cased id to turn some of them on.
 */
using System;
using EvbeDex.Common.ExtensionMethods;

namespace SSWeb.HelperClasses.Utility;
/// <summary>
/// Display flags for a report page; each defaults to false.
/// </summary>
public class SeoReportControlVisibility
{
    /// <summary>
    /// Set only together with ShowCompetitors, and only for seo_searchenginerankings and
    /// seo_keywordrankings.
    /// </summary>
    public bool IncludeMainSiteWithCompetitors;

    public bool ShowCompetitors;

    public bool ShowDateRange;

    public bool ShowGroupBy;

    public bool ShowKeywords;

    public bool ShowRows;

    public bool ShowSearchEngines;
}
public static class SeoReportHelper
{
    public static bool IsSeoReport(string reportId)
    {
        // True when any of the eight ids matches. Otherwise the result depends on the final
        // comparison with seo_pageranktrends.
        if (!reportId.EqualsInvariant("seo_searchenginerankings") && !reportId.EqualsInvariant("seo_visibility") && !reportId.EqualsInvariant("seo_competitivevisibility") && !reportId.EqualsInvariant("seo_visibilitytrends") && !reportId.EqualsInvariant("seo_keywordrankings") && !reportId.EqualsInvariant("seo_competitiverankings") && !reportId.EqualsInvariant("seo_keywordrankingtrends") && !reportId.EqualsInvariant("seo_competitivepagerank"))
        {
            return reportId.EqualsInvariant("seo_pageranktrends");
        }
        return true;
    }

    public static bool RequiresSeoKeywords(string reportId)
    {
        // True for seo_searchenginerankings, seo_keywordrankings, seo_competitiverankings and
        // seo_keywordrankingtrends only.
        if (!reportId.EqualsInvariant("seo_searchenginerankings") && !reportId.EqualsInvariant("seo_keywordrankings") && !reportId.EqualsInvariant("seo_competitiverankings"))
        {
            return reportId.EqualsInvariant("seo_keywordrankingtrends");
        }
        return true;
    }

    /// <summary>
    /// Answers true for exactly the ids that IsSeoReport accepts.
    /// </summary>
    public static bool RequiresSeoEngine(string reportId)
    {
        return IsSeoReport(reportId);
    }

    public static SeoReportControlVisibility GetSeoReportControlVisibility(string reportId)
    {
        SeoReportControlVisibility seoReportControlVisibility = new SeoReportControlVisibility();
        // Lower-casing makes the match case-insensitive. A null id throws here, and an id not
        // listed leaves every flag false.
        switch (reportId.ToLowerInvariant())
        {
            case "seo_searchenginerankings":
                seoReportControlVisibility.ShowCompetitors = true;
                seoReportControlVisibility.IncludeMainSiteWithCompetitors = true;
                break;
            case "seo_keywordrankings":
                seoReportControlVisibility.ShowCompetitors = true;
                seoReportControlVisibility.IncludeMainSiteWithCompetitors = true;
                break;
            // Shows only the search-engine picker, without competitors, date range, rows or
            // grouping.
            case "seo_competitiverankings":
                seoReportControlVisibility.ShowSearchEngines = true;
                break;
            // The two trend reports set the same five flags; seo_pageranktrends below differs only
            // in not showing search engines.
            case "seo_keywordrankingtrends":
                seoReportControlVisibility.ShowSearchEngines = true;
                seoReportControlVisibility.ShowDateRange = true;
                seoReportControlVisibility.ShowCompetitors = true;
                seoReportControlVisibility.ShowRows = true;
                seoReportControlVisibility.ShowGroupBy = true;
                break;
            case "seo_visibilitytrends":
                seoReportControlVisibility.ShowSearchEngines = true;
                seoReportControlVisibility.ShowDateRange = true;
                seoReportControlVisibility.ShowCompetitors = true;
                seoReportControlVisibility.ShowRows = true;
                seoReportControlVisibility.ShowGroupBy = true;
                break;
            case "seo_pageranktrends":
                seoReportControlVisibility.ShowDateRange = true;
                seoReportControlVisibility.ShowCompetitors = true;
                seoReportControlVisibility.ShowRows = true;
                seoReportControlVisibility.ShowGroupBy = true;
                break;
            // These three reports show no optional controls, the same result as an unmatched id.
            case "seo_visibility":
            case "seo_competitivevisibility":
            case "seo_competitivepagerank":
                break;
        }
        return seoReportControlVisibility;
    }
}
