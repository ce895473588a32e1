/*
 * Keeps lists of suggested SEO keywords and competitors in the ASP.NET session and sorts them for
 * display. The Set methods build a list from a service result and skip entries the site already
 * has enabled. They number the kept items from 1 and replace the session array. The Get methods
 * read those arrays back, giving an empty array when nothing is stored, and pick items by ID.
 * Sorting takes a sort string, by default from session, flags each item as already being a keyword
 * or competitor of the site, then orders by the named column; UpdateSuggestedKeywordSearchCounts
 * copies later search counts onto the stored keyword items.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Web;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.SEO;

using EvbeDex.Common.ExtensionMethods;

namespace SSWeb.HelperClasses.Seo
{
    /// <summary>
    /// Helper class for SEO
    /// </summary>
    public static class SeoHelper
    {
        /// <summary>
        /// Gets the suggested keywords stored in the session
        /// </summary>
        /// <returns>An array of the keywords</returns>
        public static SeoSuggestedKeywordSessionItem[] GetSeoSuggestedKeywordSessionData()
        {
            // A missing entry comes back as an empty array so callers can enumerate without a null
            // check; anything else stored under this key fails the cast below with an
            // InvalidCastException.
            object suggestedKeywords = HttpContext.Current.Session["SuggestedSeoKeywords"];
            if( suggestedKeywords == null )
                return new SeoSuggestedKeywordSessionItem[]{};

            return (SeoSuggestedKeywordSessionItem[])suggestedKeywords;
        }

        /// <summary>
        /// Sets the SEO suggested keyword session.
        /// </summary>
        /// <param name="processingStatus">The results to add</param>
        /// <param name="siteId">The site to pull existing keywords from.</param>
        public static void SetSuggestedKeywordsSession(SeoRelatedKeywordProcessingStatus processingStatus, int siteId)
        {
            // Used as a set of phrases already enabled on the site; the stored value is ignored.
            var existingKeywordHash = new Dictionary<string, int>();

            //Add all ony ones we already find to the hash so that we can ignore those
            var siteSettings = ServiceCommunication.GetSeoSettings(siteId);
            foreach (var existingKeyword in siteSettings.EnabledKeywords)
            {
                // Phrases are compared trimmed and lower-cased, so an enabled " Shoes " hides a
                // suggested "shoes".
                existingKeywordHash[existingKeyword.searchPhrase.Trim().ToLowerInvariant()] = 0;
            }

            // IDs count only the kept results, so they run from 1 to n without gaps in result
            // order; a phrase listed twice in the results is kept twice with two IDs.
            int id = 1;
            var suggestedKeywords = new List<SeoSuggestedKeywordSessionItem>();
            foreach (var result in processingStatus.results)
            {
                if (!existingKeywordHash.ContainsKey(result.keyword.Trim().ToLowerInvariant()))
                {
                    var suggestion = new SeoSuggestedKeywordSessionItem()
                    {
                        ID = id++,
                        Keyword = result.keyword,
                        SearchCount = result.resultsCount
                    };
                    suggestedKeywords.Add(suggestion);
                }
            }
            // Replaces any earlier suggestion list for this session rather than merging with it.
            HttpContext.Current.Session["SuggestedSeoKeywords"] = suggestedKeywords.ToArray();
        }

        /// <summary>
        /// Gets the phrases of the suggested keywords in the session with the given IDs.
        /// </summary>
        public static string[] GetKeywords(IEnumerable<int> ids)
        {
            // Duplicate or unknown IDs have no effect, and the phrases come back in session order,
            // not in the order of ids.
            var idSet = new HashSet<int>(ids);
            return GetSeoSuggestedKeywordSessionData().Where(k => idSet.Contains(k.ID)).Select(k => k.Keyword).ToArray();
        }

        /// <summary>
        /// Puts the search counts the service has retrieved so far on the suggested keywords in the session.
        /// </summary>
        /// <param name="processingStatus">The service's related keyword results</param>
        /// <returns>The session keywords of the results, in the order of the results.</returns>
        public static SeoSuggestedKeywordSessionItem[] UpdateSuggestedKeywordSearchCounts(SeoRelatedKeywordProcessingStatus processingStatus)
        {
            // Session items with the same hash key overwrite earlier ones here, so only the last
            // of them can receive counts.
            var sessionKeywords = new Dictionary<string, SeoSuggestedKeywordSessionItem>();
            foreach (var suggestion in GetSeoSuggestedKeywordSessionData())
                sessionKeywords[suggestion.GetHashKey()] = suggestion;

            var updated = new List<SeoSuggestedKeywordSessionItem>();
            foreach (var result in processingStatus.results)
            {
                SeoSuggestedKeywordSessionItem suggestion;
                // Results with no matching session item are skipped, so the returned array can be
                // shorter than the results.
                if (sessionKeywords.TryGetValue(SeoSuggestedKeywordSessionItem.GetHashKey(result.keyword), out suggestion))
                {
                    // The item is a class instance taken from the array
                    // GetSeoSuggestedKeywordSessionData returned, so this changes that array's
                    // element, not a copy.
                    suggestion.SearchCount = result.resultsCount;
                    updated.Add(suggestion);
                }
            }
            // A keyword listed twice in the results puts the same item in the returned array
            // twice.
            return updated.ToArray();
        }

        /// <summary>
        /// Sorts the suggested keywords.
        /// </summary>
        /// <param name="suggestedKeywords">Keywords to sort.</param>
        /// <param name="siteSeoSettings">Seo settings for a site</param>
        /// <returns>The sorted suggested keywords.</returns>
        public static SeoSuggestedKeywordSessionItem[] SortSuggestedKeywords(SeoSuggestedKeywordSessionItem[] suggestedKeywords, ConfigSeoSettings siteSeoSettings)
        {
            // "keyword asc" applies when no sort has been saved in the session.
            string sortString = HttpContext.Current.Session["SeoKeywordSortString"] as string ?? "keyword asc";
            return SortSuggestedKeywords(suggestedKeywords, siteSeoSettings, sortString);
        }

        public static SeoSuggestedKeywordSessionItem[] SortSuggestedKeywords(SeoSuggestedKeywordSessionItem[] suggestedKeywords, ConfigSeoSettings siteSeoSettings, string sortString)
        {
            // The string is a column name, optionally followed by asc or desc, split on single
            // spaces; only an exact second word "desc" sorts descending, so "searchcount  desc"
            // with two spaces yields three parts and sorts ascending. A null sortString throws
            // here.
            var parts = sortString.Trim().ToLowerInvariant().Split(' ');
            var sortColumn = parts[0];
            var ascending = !(parts.Length == 2 && parts[1] == "desc");

            //Derived properties for sorting
            SetIsKeyword(suggestedKeywords, siteSeoSettings);

            // OrderBy is stable, so items with equal keys keep their order from the passed array;
            // for IsKeyword, ascending puts false before true.
            switch (sortColumn)
            {
                case "keyword":
                    return ascending
                        ? suggestedKeywords.OrderBy(k => k.Keyword).ToArray()
                        : suggestedKeywords.OrderByDescending(k => k.Keyword).ToArray();
                case "iskeyword":
                    return ascending
                        ? suggestedKeywords.OrderBy(k => k.IsKeyword).ToArray()
                        : suggestedKeywords.OrderByDescending(k => k.IsKeyword).ToArray();
                case "searchcount":
                    return ascending
                        ? suggestedKeywords.OrderBy(k => k.SearchCount).ToArray()
                        : suggestedKeywords.OrderByDescending(k => k.SearchCount).ToArray();
                // An unknown column, including an empty sort string, falls back to keyword
                // ascending whatever direction was asked for.
                default:
                    return suggestedKeywords.OrderBy(k => k.Keyword).ToArray();
            }
        }

        /// <summary>
        /// The flag is set in place on the caller's objects, which the new sorted array also holds.
        /// Enabled phrases are matched through GetHashKey here, not through the trim and
        /// lower-casing used when the list was built.
        /// </summary>
        private static void SetIsKeyword(IEnumerable<SeoSuggestedKeywordSessionItem> suggestedKeywords, ConfigSeoSettings siteSeoSettings)
        {
            var existingKeywordHash = new Dictionary<string, int>();
            foreach (var existingKeyword in siteSeoSettings.EnabledKeywords)
            {
                string hash = SeoSuggestedKeywordSessionItem.GetHashKey(existingKeyword.searchPhrase);
                existingKeywordHash[hash] = 0;
            }

            foreach (SeoSuggestedKeywordSessionItem suggestedKeyword in suggestedKeywords)
            {
                string hash = suggestedKeyword.GetHashKey();
                suggestedKeyword.IsKeyword = existingKeywordHash.ContainsKey(hash);
            }
        }

        /// <summary>
        /// Gets the suggested competitors stored in the session
        /// </summary>
        /// <returns>An array of the competitors</returns>
        public static SeoSuggestedCompetitorSessionItem[] GetSeoSuggestedCompetitorSessionData()
        {
            // Same contract as the keyword getter: an empty array when nothing is stored, a cast
            // failure for any other stored type.
            object suggestedCompetitors = HttpContext.Current.Session["SuggestedSeoCompetitors"];
            if( suggestedCompetitors == null )
                return new SeoSuggestedCompetitorSessionItem[]{};

            return (SeoSuggestedCompetitorSessionItem[])suggestedCompetitors;
        }

        /// <summary>
        /// Sets the SEO suggested competitors session.
        /// </summary>
        /// <param name="processingStatus">The results to add</param>
        /// <param name="siteId">The site to pull existing competitors from.</param>
        public static void SetSuggestedCompetitorsSession(SeoPossibleCompetitorStatus processingStatus, int siteId)
        {
            var existingCompetitorHash = new Dictionary<string, int>();

            //Add all ony ones we already find to the hash so that we can ignore those
            var siteSettings = ServiceCommunication.GetSeoSettings(siteId);
            foreach (var existingCompetitor in siteSettings.EnabledCompetitors)
            {
                // Enabled competitor URLs are matched here as whole trimmed, lower-cased strings,
                // not by root domain.
                existingCompetitorHash[existingCompetitor.url.Trim().ToLowerInvariant()] = 0;
            }

            // IDs are assigned in result order before the list is reordered by score below, so an
            // item's ID does not reflect its rank.
            int id = 1;
            var suggestedCompetitors = new List<SeoSuggestedCompetitorSessionItem>();
            foreach (var result in processingStatus.results)
            {
                if (!existingCompetitorHash.ContainsKey(result.url.Trim().ToLowerInvariant()))
                {
                    var suggestion = new SeoSuggestedCompetitorSessionItem()
                    {
                        ID = id++, 
                        Domain = result.url,
                        Rankings = result.positions
                    };
                    suggestedCompetitors.Add(suggestion);
                }
            }

            // rarely this could come back with more than 200 records.  Take top 200
            suggestedCompetitors = suggestedCompetitors.OrderByDescending(s => s.Score).ToList();
            // At most 200 items are kept, highest Score first; with fewer than 200 the actual
            // count is used so GetRange stays in bounds.
            suggestedCompetitors = suggestedCompetitors.GetRange(0, (suggestedCompetitors.Count > 200 ? 200 : suggestedCompetitors.Count));
            // The stored array stays in descending Score order, which matches the default "score
            // desc" sort.
            HttpContext.Current.Session["SuggestedSeoCompetitors"] = suggestedCompetitors.ToArray();
        }

        /// <summary>
        /// Gets the suggested competitors in the session with the given IDs.
        /// </summary>
        public static SeoSuggestedCompetitorSessionItem[] GetCompetitors(IEnumerable<int> ids)
        {
            // Returns the items themselves in session order; duplicate or unknown IDs are ignored.
            var idSet = new HashSet<int>(ids);
            return GetSeoSuggestedCompetitorSessionData().Where(c => idSet.Contains(c.ID)).ToArray();
        }

        /// <summary>
        /// Sorts the suggested competitors.
        /// </summary>
        /// <param name="suggestedCompetitors">Competitors to sort.</param>
        /// <param name="siteSeoSettings">Seo settings for a site</param>
        /// <returns>The sorted suggested competitors.</returns>
        public static SeoSuggestedCompetitorSessionItem[] SortSuggestedCompetitors(SeoSuggestedCompetitorSessionItem[] suggestedCompetitors, ConfigSeoSettings siteSeoSettings)
        {
            string sortString = HttpContext.Current.Session["SeoSuggestedCompetitorSortString"] as string ?? "score desc";
            return SortSuggestedCompetitors(suggestedCompetitors, siteSeoSettings, sortString);
        }

        public static SeoSuggestedCompetitorSessionItem[] SortSuggestedCompetitors(SeoSuggestedCompetitorSessionItem[] suggestedCompetitors, ConfigSeoSettings siteSeoSettings, string sortString)
        {
            // A lone column sorts ascending, so "url" orders by Url from A to Z.
            var parts = sortString.Trim().ToLowerInvariant().Split(' ');
            var sortColumn = parts[0];
            var ascending = !(parts.Length == 2 && parts[1] == "desc");

            //Derived properties for sorting
            SetIsCompetitor(suggestedCompetitors, siteSeoSettings);

            switch (sortColumn)
            {
                case "name":
                    return ascending
                        ? suggestedCompetitors.OrderBy(k => k.Name).ToArray()
                        : suggestedCompetitors.OrderByDescending(k => k.Name).ToArray();
                case "url":
                    return ascending
                        ? suggestedCompetitors.OrderBy(k => k.Url).ToArray()
                        : suggestedCompetitors.OrderByDescending(k => k.Url).ToArray();
                case "score":
                    return ascending
                        ? suggestedCompetitors.OrderBy(k => k.Score).ToArray()
                        : suggestedCompetitors.OrderByDescending(k => k.Score).ToArray();
                case "iscompetitor":
                    return ascending
                        ? suggestedCompetitors.OrderBy(k => k.IsCompetitor).ToArray()
                        : suggestedCompetitors.OrderByDescending(k => k.IsCompetitor).ToArray();
                // Unknown columns sort by Url ascending, ignoring any "desc".
                default:
                    return suggestedCompetitors.OrderBy(k => k.Url).ToArray();
            }
        }

        /// <summary>
        /// Enabled competitors are reduced to a root domain before hashing, and those whose URL
        /// cannot be parsed are left out, so they never mark a suggestion. The flag is set in place
        /// on the passed items.
        /// </summary>
        private static void SetIsCompetitor(IEnumerable<SeoSuggestedCompetitorSessionItem> suggestedCompetitors, ConfigSeoSettings siteSeoSettings)
        {
            var existingCompetitorHash = new Dictionary<string, int>();
            foreach (var competitor in siteSeoSettings.EnabledCompetitors)
            {
                string root;
                if (TryGetRootUrl(competitor.url, out root))
                {
                    string hash = SeoSuggestedCompetitorSessionItem.GetHaskKey(root);
                    existingCompetitorHash[hash] = 0;
                }
            }

            foreach (var suggestedCompetitor in suggestedCompetitors)
            {
                string hash = suggestedCompetitor.GetHashKey();
                suggestedCompetitor.IsCompetitor = existingCompetitorHash.ContainsKey(hash);
            }
        }

        /// <summary>
        /// Keeps the last two host labels, or three when the last label has at most two letters and
        /// the one before it at most three. Any exception, including a null linkUrl at Trim, yields
        /// false.
        /// </summary>
        private static bool TryGetRootUrl(string linkUrl, out string rootUrl)
        {
            // The out value must be assigned before every return, including the one in the catch.
            rootUrl = "";
            try
            {
                string url = linkUrl.Trim().ToLowerInvariant();
                if (!url.Contains("://"))
                    url = "http://" + url;
                if (!Uri.IsWellFormedUriString(url, UriKind.Absolute))
                    return false;

                var uriHost = new Uri(url).Host;
                var parts = uriHost.Split('.');
                // A single-label host such as "localhost" has no root domain.
                if (parts.Length < 2)
                    return false;

                // Two labels are already the root: "example.com" is returned as is.
                if (parts.Length == 2)
                {
                    rootUrl = parts[0] + "." + parts[1];
                    return true;
                }
                
                var topLevelLength = parts[parts.Length - 1].Length;
                var secondLevelLength = parts[parts.Length - 2].Length;

                if (topLevelLength <= 2 && secondLevelLength <= 3)
                {
                    rootUrl = parts[parts.Length - 3] + "." + parts[parts.Length - 2] + "." + parts[parts.Length - 1];
                    return true;
                }

                rootUrl = parts[parts.Length - 2] + "." + parts[parts.Length - 1];
                return true;
            }
            catch
            {
                return false;
            }
        }
    }
}
