/*
 * Builds report tables from per-day stats files: URI stems, directories and extensions, plus pages
 * seen by spiders but not by visitors, or the other way round. Each query walks every day from
 * query.dateStart to query.dateEnd inclusive. For each day it clears and reopens a reused stats
 * reader, pulls records with ReadOne until it returns null, and closes the reader in a finally
 * block. Matching records are either summed into a hashtable of DailyTotalStatsRecordBase keyed by
 * a lowercased string, or stored as keys of dictionaries used as sets. The result becomes a
 * DataTable, goes through CommonQueryFunctions.SortAndLimitDataTable, and the footer comes from
 * the same CommonQueryFunctions instance.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Web;
using SStatSvc;
using SStatSvc.Communication;
using SStatSvc.Config;
using SStatSvc.Stats;
using RalveLia.Config.Remoting.Interfaces; using RalveLia.Config.Remoting.POCO;
using SStatSvc.LogFiles.Smarter.Lookups;
using SStatSvc.LogFiles.Smarter;
using System.Data.SqlClient;
using System.Globalization;
using System.Collections.Specialized;

namespace SStatSvc.Queries
{
    /// <summary>
    /// Holds only static query methods; the private constructor keeps it from being instantiated.
    /// </summary>
    public class URI
    {

        private URI()
        {
        }

        /// <summary>
        /// Queries the data and extracts information about URI Stems by Extension for track property reporting
        /// </summary>
        /// <param name="query">The QueryParameters</param>
        /// <param name="ret">The empty QueryDataReturn</param>
        /// <param name="extensions">Types of extensions to query</param>
        /// <param name="countDefaultDocs">If true, all items that count as directory views are counted as well.</param>
        public static void fURIStemQueryByExtension(StatsQuery query, ref QueryDataReturn ret, System.String[] extensions, Boolean countDefaultDocs)
        {
            // Uses the one flag for both counting and combining default documents, so directory
            // views are either both counted and trimmed, or neither.
            fURIStemQueryByExtension(query, ref ret, extensions, countDefaultDocs, countDefaultDocs);
        }

        /// <summary>
        /// Queries the data and extracts information about URI Stems by Extension for track property reporting
        /// </summary>
        /// <param name="query">The QueryParameters</param>
        /// <param name="ret">The empty QueryDataReturn</param>
        /// <param name="extensions">Types of extensions to query</param>
        /// <param name="countDefaultDocs">If true, all items that count as directory views are counted as well.</param>
        /// <param name="combineDefaultDocs">If true, then any URIs that are directory views are combined with the directory's URL</param>
        public static void fURIStemQueryByExtension(StatsQuery query, ref QueryDataReturn ret, System.String[] extensions, Boolean countDefaultDocs, Boolean combineDefaultDocs)
        {
            // One reader object serves every day in the range; it is cleared and reopened per day
            // and closed in the finally block.
            URIStatsItem siUriStem = new URIStatsItem(query.details);
            System.Collections.Hashtable htMatches = CollectionsUtil.CreateCaseInsensitiveHashtable();
            // The range is inclusive and steps one day at a time; if dateStart is after dateEnd,
            // no day is read and nothing is aggregated.
            for (DateTime dateCur = query.dateStart; dateCur <= query.dateEnd; dateCur = dateCur.AddDays(1))
            {
                try
                {
                    siUriStem.Clear();
                    siUriStem.OpenForReading(dateCur);
                    TextStatsItemRecord irCur;
                    while ((irCur = (TextStatsItemRecord)(siUriStem.ReadOne())) != null)
                    {
                        String sReferer = irCur.Value;
                        // The key is lowercased with the current culture before any test, so every
                        // later check and the hashtable key use this lowercased form.
                        String sRefererLower = sReferer.ToLower();
                        // Trimming happens before the extension test, so the extension check, the
                        // where clause and the hashtable key all see the trimmed string, and
                        // trimmed variants share one key.
                        if (combineDefaultDocs)
                        {
                            sRefererLower = Hit.TrimDefaultDocuments(sRefererLower, query.details);
                        }

                        Boolean bValid = false;
                        // A null extension list accepts every URI; an empty array accepts none by
                        // extension, leaving only directory hits when countDefaultDocs is set.
                        if (extensions == null)
                        {
                            bValid = true;
                        }
                        else
                        {
                            foreach (String cex in extensions)
                            {
                                // Each entry is tested as a suffix of the lowercased URI exactly
                                // as the caller passed it, and the first match stops the scan.
                                if (sRefererLower.EndsWithInvariant(cex))
                                {
                                    bValid = true;
                                    break;
                                }
                            }
                        }

                        // Directory hits are only a fallback for URIs that failed the extension
                        // test, and the single flag means each record is added at most once.
                        if (!bValid)
                        {
                            if (countDefaultDocs)
                            {
                                if (Hit.IsDirectoryHit(sRefererLower))
                                {
                                    bValid = true;
                                }
                            }
                        }
                        if (bValid)
                        {
                            // Records whose hits, sessions and bandwidth sum to zero are dropped
                            // even if they pass the filters; PageViews is not part of that sum.
                            // The where clause is checked against the lowercased, possibly trimmed
                            // key.
                            if (irCur.Hits + irCur.Sessions + irCur.Bandwidth > 0 && query.qi.ValuePassesWhere("uristemtext", sRefererLower))
                            {
                                // Totals accumulate across days and across records that map to the
                                // same key: '/a.aspx' with 3 hits on one day and 5 on the next
                                // ends with Hits 8.
                                DailyTotalStatsRecordBase hmDaily = (DailyTotalStatsRecordBase)htMatches[sRefererLower];
                                if (hmDaily == null)
                                {
                                    hmDaily = new DailyTotalStatsRecordBase();
                                    htMatches[sRefererLower] = hmDaily;
                                }

                                hmDaily.Hits += irCur.Hits;
                                hmDaily.PageViews += irCur.PageViews;
                                hmDaily.Sessions += irCur.Sessions;
                                hmDaily.Bandwidth += irCur.Bandwidth;
                            }
                        }
                    }
                }
                finally
                {
                    // There is no catch here, so an error on any day ends the query and propagates
                    // after the reader is closed.
                    siUriStem.CloseForReading();
                }

            }

            CommonQueryFunctions cqf = new CommonQueryFunctions();
            // Converts the aggregated hashtable using 'URIStemText' as the key column name;
            // FinalizeAndRetrieveTable is called only after SortAndLimitDataTable has used the
            // same cqf instance.
            System.Data.DataTable dtDataset = CommonQueryFunctions.HashtableToDataTable(htMatches, "URIStemText");

            ret.TableData = CommonQueryFunctions.SortAndLimitDataTable(dtDataset, cqf, query);
            ret.FooterData = cqf.FinalizeAndRetrieveTable();
            // Marks the query as sorted, since SortAndLimitDataTable has already ordered and
            // limited the rows.
            query.AlreadySorted = true;
        }

        /// <summary>
        /// Gets your consolidated page lists and figures out which pages are indexed and which pages are not
        /// </summary>
        /// <param name="query">The query object</param>
        /// <param name="ret">The QueryDataReturn variable to push information into</param>
        public static void fPagesNotIndexed(StatsQuery query, ref QueryDataReturn ret)
        {
            LookupSupport ls = new LookupSupport(query.details);
            DateTime dateCur;
            URIStatsItem siUriStem = new URIStatsItem(query.details);
            URIStatsItem_Spider siUriStem_Spider = new URIStatsItem_Spider(query.details);
            Dictionary<string, int> htNormalIndex = new Dictionary<string, int>();
            Dictionary<string, int> htNormalNotIndex = new Dictionary<string, int>();
            // Normalises the site's page extensions: each is trimmed and lowercased invariantly
            // and blanks are dropped, so ' .ASPX ' becomes '.aspx'. With no configured list the
            // array is empty, and only directory hits count as pages.
            string[] fExtenstions = query.details.ExtensionPages;
            if (fExtenstions != null)
            {
                List<string> tmpExtArray = new List<string>();
                foreach (string ss in fExtenstions)
                {
                    string s = ss.Trim().ToLowerInvariant();
                    if (s.Length > 0) tmpExtArray.Add(s);
                }
                fExtenstions = tmpExtArray.ToArray();
            }
            else
            {
                fExtenstions = new string[0];
            }
            string spiderFilter = "";
            bool filterBySpider = false;
            LookupSupport ls2 = null;
            try
            {
                // If reading the spider filter throws, filtering is turned off and every spider's
                // records are used.
                spiderFilter = CommonQueryFunctions.GetSpiderFilter(query);
                filterBySpider = !String.IsNullOrEmpty(spiderFilter);
                if (filterBySpider)
                    ls2 = new LookupSupport(query.details);
            }
            catch
            {
                filterBySpider = false;
            }
            for (dateCur = query.dateStart; dateCur <= query.dateEnd; dateCur = dateCur.AddDays(1))
            { //get the bots
                // The empty catch below swallows a failing day, unlike in the aggregate queries;
                // keys gathered before the failure stay in the set and the next day is still read.
                try
                {
                    siUriStem_Spider.Clear();
                    siUriStem_Spider.OpenForReading(dateCur);
                    TextStatsItemRecord_Spider irCur;
                    while ((irCur = (TextStatsItemRecord_Spider)siUriStem_Spider.ReadOne()) != null)
                    {
                        if (filterBySpider && ls2 != null)
                        {
                            // The spider name is resolved to an ID against the lookup for the
                            // record's day, and records from any other spider are skipped.
                            ls2.Day = dateCur;
                            int spiderMatchID = ls2.SpiderBots.GetIndexNoAdd(spiderFilter);
                            if (irCur.SpiderID != spiderMatchID) continue;
                        }
                        String sReferer = irCur.Value;
                        String sRefererLower = sReferer.Trim().ToLower();
                        // Default documents are trimmed unconditionally in both passes, so keys
                        // from the two passes are formed the same way before they are compared.
                        sRefererLower = Hit.TrimDefaultDocuments(sRefererLower, query.details);
                        if (sRefererLower.HasValue())
                            htNormalIndex[sRefererLower] = 0;
                    }
                }
                catch { }
                finally
                {
                    siUriStem_Spider.CloseForReading();
                }
            }

            // Second pass: a visitor URI qualifies as a page by extension or as a directory hit,
            // and is reported only when no spider hit it. For example, spiders on '/a.aspx' with
            // visitors on '/a.aspx' and '/b.aspx' leave only '/b.aspx'.
            for (dateCur = query.dateStart; dateCur <= query.dateEnd; dateCur = dateCur.AddDays(1))
            { //get people hits
                try
                {
                    siUriStem.Clear();
                    siUriStem.OpenForReading(dateCur);
                    TextStatsItemRecord irCur;
                    while ((irCur = (TextStatsItemRecord)siUriStem.ReadOne()) != null)
                    {
                        String sReferer = irCur.Value;
                        String sRefererLower = sReferer.Trim().ToLowerInvariant();
                        sRefererLower = Hit.TrimDefaultDocuments(sRefererLower, query.details);

                        bool bValid = false;
                        foreach (string s in fExtenstions)
                        {
                            if (sRefererLower.EndsWith(s))
                            {
                                bValid = true;
                                break;
                            }
                        }
                        if (!bValid)
                        {
                            if (Hit.IsDirectoryHit(sRefererLower)) bValid = true;
                        }
                        // Both dictionaries are sets, so a page hit on many days or many times
                        // still yields one row.
                        if (bValid && sRefererLower.HasValue() && !htNormalIndex.ContainsKey(sRefererLower))
                        {
                            htNormalNotIndex[sRefererLower] = 0;
                        }
                    }

                }
                catch { }
                finally
                {
                    siUriStem.CloseForReading();
                }
            }
            DataRow drCur;
            // The result has a single 'Page' string column with one row per page and no totals;
            // unlike the aggregate queries, this one leaves query.AlreadySorted unchanged.
            System.Data.DataTable dtDataset = new DataTable("results");
            dtDataset.Columns.Add("Page", typeof(string));
            foreach (string s in htNormalNotIndex.Keys)
            {
                drCur = dtDataset.NewRow();
                drCur[0] = s;
                dtDataset.Rows.Add(drCur);
            }
            CommonQueryFunctions cqf = new CommonQueryFunctions();
            dtDataset = CommonQueryFunctions.SortAndLimitDataTable(dtDataset, cqf, query);
            ret.TableData = dtDataset;
            ret.FooterData = cqf.FinalizeAndRetrieveTable();
        }

        /// <summary>
        /// Gets your consolidated page lists and figures out which pages are indexed and which pages are not
        /// </summary>
        /// <param name="query">The query object</param>
        /// <param name="ret">The QueryDataReturn variable to push information into</param>
        public static void fPagesIndexedNotHitByPeople(StatsQuery query, ref QueryDataReturn ret)
        {
            // Mirrors fPagesNotIndexed with the roles swapped: visitors fill the set first, and
            // spider URIs are then checked against it.
            LookupSupport ls = new LookupSupport(query.details);
            DateTime dateCur;
            URIStatsItem siUriStem = new URIStatsItem(query.details);
            URIStatsItem_Spider siUriStem_Spider = new URIStatsItem_Spider(query.details);
            Dictionary<string, int> htNormalIndex = new Dictionary<string, int>();
            Dictionary<string, int> htNormalNotIndex = new Dictionary<string, int>();
            string[] fExtenstions = query.details.ExtensionPages;
            if (fExtenstions != null)
            {
                List<string> tmpExtArray = new List<string>();
                foreach (string ss in fExtenstions)
                {
                    string s = ss.Trim().ToLowerInvariant();
                    if (s.Length > 0) tmpExtArray.Add(s);
                }
                fExtenstions = tmpExtArray.ToArray();
            }
            else
            {
                fExtenstions = new string[0];
            }
            string spiderFilter = "";
            bool filterBySpider = false;
            LookupSupport ls2 = null;
            try
            {
                spiderFilter = CommonQueryFunctions.GetSpiderFilter(query);
                filterBySpider = !String.IsNullOrEmpty(spiderFilter);
                if (filterBySpider)
                    ls2 = new LookupSupport(query.details);
            }
            catch
            {
                filterBySpider = false;
            }
            // First pass takes every non-empty trimmed visitor URI with no extension test, so any
            // visitor hit on a URI keeps it out of the result.
            for (dateCur = query.dateStart; dateCur <= query.dateEnd; dateCur = dateCur.AddDays(1))
            { //get people hits
                try
                {
                    siUriStem.Clear();
                    siUriStem.OpenForReading(dateCur);
                    TextStatsItemRecord irCur;
                    while ((irCur = (TextStatsItemRecord)siUriStem.ReadOne()) != null)
                    {
                        String sReferer = irCur.Value;
                        String sRefererLower = sReferer.Trim().ToLower();
                        sRefererLower = Hit.TrimDefaultDocuments(sRefererLower, query.details);
                        if (sRefererLower.HasValue())
                            htNormalIndex[sRefererLower] = 0;
                    }
                }
                catch { }
                finally
                {
                    siUriStem.CloseForReading();
                }
            }
            // Second pass keeps URIs from the selected spider, or from all spiders when there is
            // no filter, that are pages by extension or directory hit and that no visitor
            // requested. Spiders on '/old.aspx' and '/a.aspx' with visitors only on '/a.aspx'
            // yield '/old.aspx'.
            for (dateCur = query.dateStart; dateCur <= query.dateEnd; dateCur = dateCur.AddDays(1))
            { //get the bots
                try
                {
                    siUriStem_Spider.Clear();
                    siUriStem_Spider.OpenForReading(dateCur);
                    TextStatsItemRecord_Spider irCur;
                    while ((irCur = (TextStatsItemRecord_Spider)siUriStem_Spider.ReadOne()) != null)
                    {
                        if (filterBySpider && ls2 != null)
                        {
                            ls2.Day = dateCur;
                            int spiderMatchID = ls2.SpiderBots.GetIndexNoAdd(spiderFilter);
                            if (irCur.SpiderID != spiderMatchID) continue;
                        }
                        String sReferer = irCur.Value;
                        String sRefererLower = sReferer.Trim().ToLowerInvariant();
                        sRefererLower = Hit.TrimDefaultDocuments(sRefererLower, query.details);

                        bool bValid = false;
                        foreach (string s in fExtenstions)
                        {
                            if (sRefererLower.EndsWith(s))
                            {
                                bValid = true;
                                break;
                            }
                        }
                        if (!bValid)
                        {
                            if (Hit.IsDirectoryHit(sRefererLower)) bValid = true;
                        }
                        if (bValid && sRefererLower.HasValue() && !htNormalIndex.ContainsKey(sRefererLower))
                        {
                            htNormalNotIndex[sRefererLower] = 0;
                        }
                    }

                }
                catch { }
                finally
                {
                    siUriStem_Spider.CloseForReading();
                }
            }
            DataRow drCur;
            // As in fPagesNotIndexed, the table has one 'Page' column and no hit totals.
            System.Data.DataTable dtDataset = new DataTable("results");
            dtDataset.Columns.Add("Page", typeof(string));
            foreach (string s in htNormalNotIndex.Keys)
            {
                drCur = dtDataset.NewRow();
                drCur[0] = s;
                dtDataset.Rows.Add(drCur);
            }
            CommonQueryFunctions cqf = new CommonQueryFunctions();
            dtDataset = CommonQueryFunctions.SortAndLimitDataTable(dtDataset, cqf, query);
            ret.TableData = dtDataset;
            ret.FooterData = cqf.FinalizeAndRetrieveTable();
        }

        public static void fURIStemQueryByExtension_Spider(StatsQuery query, ref QueryDataReturn ret, System.String[] extensions, Boolean countDefaultDocs, SiteSettings siteSettings)
        {
            // Passes countDefaultDocs as combineDefaultDocs too, and forwards siteSettings, which
            // the full overload uses only to build the spider lookup.
            fURIStemQueryByExtension_Spider(query, ref ret, extensions, countDefaultDocs, countDefaultDocs, siteSettings);
        }


        /// <summary>
        /// Queries the data and extracts information about URI Stems by Extension for track property reporting
        /// </summary>
        /// <param name="query">The QueryParameters</param>
        /// <param name="ret">The empty QueryDataReturn</param>
        /// <param name="extensions">Types of extensions to query</param>
        /// <param name="countDefaultDocs">If true, all items that count as directory views are counted as well.</param>
        /// <param name="combineDefaultDocs">If true, then any URIs that are directory views are combined with the directory's URL</param>
        public static void fURIStemQueryByExtension_Spider(StatsQuery query, ref QueryDataReturn ret, System.String[] extensions, Boolean countDefaultDocs, Boolean combineDefaultDocs, SiteSettings siteSettings)
        {
            // Performs the same aggregation as fURIStemQueryByExtension, but over spider records
            // and with an optional spider filter.
            URIStatsItem_Spider urlStats = new URIStatsItem_Spider(query.details);
            System.Collections.Hashtable htMatches = CollectionsUtil.CreateCaseInsensitiveHashtable();
            // Lowercases the caller's extensions array in place, so the caller sees the lowercased
            // entries afterwards; a null entry throws here before any day is read.
            if (extensions != null)
            {
                for (int i = 0; i < extensions.Length; i++)
                {
                    extensions[i] = extensions[i].ToLower(System.Globalization.CultureInfo.InvariantCulture);
                }
            }

            string spiderFilter = "";
            bool filterBySpider = false;
            LookupSupport ls2 = null;
            try
            {
                spiderFilter = CommonQueryFunctions.GetSpiderFilter(query);
                filterBySpider = !String.IsNullOrEmpty(spiderFilter);
                // The spider lookup is built from siteSettings rather than from query.details.
                if (filterBySpider)
                    ls2 = new LookupSupport(siteSettings);
            }
            catch
            {
                filterBySpider = false;
            }

            for (DateTime dateCur = query.dateStart; dateCur <= query.dateEnd; dateCur = dateCur.AddDays(1))
            {
                try
                {
                    urlStats.Clear();
                    urlStats.OpenForReading(dateCur);
                    TextStatsItemRecord_Spider irCur;
                    while ((irCur = (TextStatsItemRecord_Spider)urlStats.ReadOne()) != null)
                    {
                        if (filterBySpider && ls2 != null)
                        {
                            // Each record re-resolves the spider ID for the current day, and a
                            // record is kept only if its SpiderID equals that ID.
                            ls2.Day = dateCur;
                            int spiderMatchID = ls2.SpiderBots.GetIndexNoAdd(spiderFilter);
                            if (irCur.SpiderID != spiderMatchID) continue;
                        }

                        //get  URL
                        String sTarget = irCur.Value;
                        String sTargetLower = sTarget.ToLower();
                        if (combineDefaultDocs)
                        {
                            sTargetLower = Hit.TrimDefaultDocuments(sTargetLower, query.details);
                        }

                        //see if this is in the list of extensions we're looking for
                        Boolean bValid = false;
                        if (extensions == null)
                        {
                            bValid = true;
                        }
                        else
                        {
                            foreach (String cex in extensions)
                            {
                                if (sTargetLower.EndsWith(cex))
                                {
                                    bValid = true;
                                    break;
                                }
                            }
                        }

                        //check if this is a directory view 
                        if (!bValid)
                        {
                            if (countDefaultDocs)
                            {
                                if (Hit.IsDirectoryHit(sTargetLower))
                                {
                                    bValid = true;
                                }
                            }
                        }

                        //add it to your URL list
                        if (bValid
                            && (irCur.Hits + irCur.Sessions + irCur.Bandwidth > 0)
                            && (query.qi.ValuePassesWhere("uristemtext", sTargetLower)))
                        {
                            // A record is added only if it is valid by extension or directory hit,
                            // has a nonzero sum of hits, sessions and bandwidth, and passes the
                            // 'uristemtext' where clause. Totals then sum across days per key.
                            DailyTotalStatsRecordBase hmDaily = (DailyTotalStatsRecordBase)htMatches[sTargetLower];
                            if (hmDaily == null)
                            {
                                hmDaily = new DailyTotalStatsRecordBase();
                                htMatches[sTargetLower] = hmDaily;
                            }

                            hmDaily.Hits += irCur.Hits;
                            hmDaily.PageViews += irCur.PageViews;
                            hmDaily.Sessions += irCur.Sessions;
                            hmDaily.Bandwidth += irCur.Bandwidth;
                        }
                    }
                }
                finally
                {
                    // No catch here, so a failing day ends the query after the reader is closed.
                    urlStats.CloseForReading();
                }

            }

            CommonQueryFunctions cqf = new CommonQueryFunctions();
            System.Data.DataTable dtDataset = CommonQueryFunctions.HashtableToDataTable(htMatches, "URIStemText");

            ret.TableData = CommonQueryFunctions.SortAndLimitDataTable(dtDataset, cqf, query);
            ret.FooterData = cqf.FinalizeAndRetrieveTable();
            query.AlreadySorted = true;
        }

        /// <summary>
        /// Queries the data and extracts information about the top directories
        /// </summary>
        /// <param name="query">The query parameters</param>
        /// <param name="ret">The empty query return</param>
        public static void fTopDirectories(StatsQuery query, ref QueryDataReturn ret)
        {

            // The reader is held as DailyTotalStatsBase, so each record is cast to
            // TextStatsItemRecord as it is read.
            DailyTotalStatsBase siUriStem = new URIStatsItem(query.details);
            // A plain case-sensitive Hashtable is enough here because every directory key is built
            // from the lowercased URI.
            Hashtable htDirectories = new Hashtable();

            for (DateTime dateCur = query.dateStart; dateCur <= query.dateEnd; dateCur = dateCur.AddDays(1))
            {
                try
                {
                    siUriStem.Clear();
                    siUriStem.OpenForReading(dateCur);
                    DailyTotalStatsRecordBase hmDaily;
                    TextStatsItemRecord irCur;
                    while ((irCur = (TextStatsItemRecord)siUriStem.ReadOne()) != null)
                    {
                        //get the URL
                        String sReferer = irCur.Value;
                        String sRefererLower = sReferer.ToLower();
                        // Zero-total records are skipped before any directory is derived.
                        if (irCur.Hits + irCur.Sessions + irCur.Bandwidth > 0)
                        {
                            //trim off the file 
                            String sDir = sRefererLower.Replace('\\', '/');
                            // The directory is everything up to and including the last slash,
                            // after backslashes become slashes: '/img\logo.png' becomes '/img/',
                            // and a value with no slash falls into '/'.
                            int iLastSlash = sDir.LastIndexOf('/');
                            if (iLastSlash != -1)
                            {
                                sDir = sDir.Substring(0, iLastSlash + 1);
                            }
                            else
                            {
                                sDir = "/";
                            }

                            // The where clause is tested against the derived directory under the
                            // 'directory' field name, not against the full URI.
                            if (query.qi.ValuePassesWhere("directory", sDir))
                            {
                                hmDaily = (DailyTotalStatsRecordBase)htDirectories[sDir];
                                if (hmDaily == null)
                                {
                                    hmDaily = new DailyTotalStatsRecordBase();
                                    htDirectories[sDir] = hmDaily;
                                }

                                hmDaily.Hits += irCur.Hits;
                                // PageViews here adds the record's Hits when IsPageView accepts
                                // the URI, instead of using the record's own PageViews; a page
                                // with 4 hits adds 4 page views.
                                if (Hit.IsPageView(sRefererLower, query.details)) hmDaily.PageViews += irCur.Hits;
                                hmDaily.Sessions += irCur.Sessions;
                                hmDaily.Bandwidth += irCur.Bandwidth;
                            }
                        }
                    }
                }
                finally
                {
                    siUriStem.CloseForReading();
                }

            }

            CommonQueryFunctions cqf = new CommonQueryFunctions();
            // Keys become the 'Directory' column, and the query is then marked as already sorted.
            System.Data.DataTable dtDataset = CommonQueryFunctions.HashtableToDataTable(htDirectories, "Directory");

            ret.TableData = CommonQueryFunctions.SortAndLimitDataTable(dtDataset, cqf, query);
            ret.FooterData = cqf.FinalizeAndRetrieveTable();
            query.AlreadySorted = true;
        }

        /// <summary>
        /// Queries the data and extracts information about the top directories
        /// </summary>
        /// <param name="query">The query parameters</param>
        /// <param name="ret">The empty query return</param>
        public static void fTopDirectories_Spider(StatsQuery query, ref QueryDataReturn ret)
        {

            DailyTotalStatsBase siUriStem = new URIStatsItem_Spider(query.details);
            Hashtable htDirectories = new Hashtable();
            // The spider filter is read outside any try block, so an error from it ends this
            // query; an empty filter means no lookup is built and all spiders count.
            string spiderFilter = CommonQueryFunctions.GetSpiderFilter(query);
            LookupSupport ls = spiderFilter.Length > 0 ? new LookupSupport(query.details) : null;

            for (DateTime dateCur = query.dateStart; dateCur <= query.dateEnd; dateCur = dateCur.AddDays(1))
            {
                // The lookup's day is set before that day's records are read, so spider IDs
                // resolve against the matching day's lookup.
                if (ls != null)
                    ls.Day = dateCur;
                try
                {
                    siUriStem.Clear();
                    siUriStem.OpenForReading(dateCur);
                    DailyTotalStatsRecordBase hmDaily;
                    TextStatsItemRecord_Spider irCur;
                    while ((irCur = (TextStatsItemRecord_Spider)siUriStem.ReadOne()) != null)
                    {
                        // Records from other spiders are skipped before the zero-total test and
                        // the directory derivation.
                        if (ls != null && irCur.SpiderID != ls.SpiderBots.GetIndexNoAdd(spiderFilter))
                            continue;
                        //get the URL
                        String sReferer = irCur.Value;
                        String sRefererLower = sReferer.ToLower();
                        if (irCur.Hits + irCur.Sessions + irCur.Bandwidth > 0)
                        {
                            //trim off the file 
                            String sDir = sRefererLower.Replace('\\', '/');
                            int iLastSlash = sDir.LastIndexOf('/');
                            if (iLastSlash != -1)
                            {
                                sDir = sDir.Substring(0, iLastSlash + 1);
                            }
                            else
                            {
                                sDir = "/";
                            }

                            if (query.qi.ValuePassesWhere("directory", sDir))
                            {
                                hmDaily = (DailyTotalStatsRecordBase)htDirectories[sDir];
                                if (hmDaily == null)
                                {
                                    hmDaily = new DailyTotalStatsRecordBase();
                                    htDirectories[sDir] = hmDaily;
                                }

                                hmDaily.Hits += irCur.Hits;
                                // As in fTopDirectories, page views are counted from Hits for URIs
                                // that IsPageView accepts.
                                if (Hit.IsPageView(sRefererLower, query.details)) hmDaily.PageViews += irCur.Hits;
                                hmDaily.Sessions += irCur.Sessions;
                                hmDaily.Bandwidth += irCur.Bandwidth;
                            }
                        }
                    }
                }
                finally
                {
                    siUriStem.CloseForReading();
                }

            }

            CommonQueryFunctions cqf = new CommonQueryFunctions();
            System.Data.DataTable dtDataset = CommonQueryFunctions.HashtableToDataTable(htDirectories, "Directory");

            ret.TableData = CommonQueryFunctions.SortAndLimitDataTable(dtDataset, cqf, query);
            ret.FooterData = cqf.FinalizeAndRetrieveTable();
            query.AlreadySorted = true;
        }


        /// <summary>
        /// Queries the data and extracts extentions for track property reporting
        /// </summary>
        /// <param name="query">The QueryParameters</param>
        /// <param name="ret">The empty QueryDataReturn</param>
        public static void fUriStemExtensions(StatsQuery query, ref QueryDataReturn ret)
        {
            URIStatsItem siUriStem = new URIStatsItem(query.details);
            // Keys are lowercased extensions, so '.ASPX' and '.aspx' share one row.
            Hashtable htExtensions = new Hashtable();

            for (DateTime dateCur = query.dateStart; dateCur <= query.dateEnd; dateCur = dateCur.AddDays(1))
            {
                try
                {
                    siUriStem.Clear();
                    siUriStem.OpenForReading(dateCur);

                    DailyTotalStatsRecordBase hmDaily;
                    TextStatsItemRecord irCur;
                    while ((irCur = (TextStatsItemRecord)siUriStem.ReadOne()) != null)
                    {
                        String sReferer = irCur.Value;
                        // The extension starts at the last dot anywhere in the value; URIs with no
                        // dot add nothing to this report.
                        int lastDot = sReferer.LastIndexOf(".");
                        if (lastDot != -1)
                        {
                            String sExtLower = sReferer.Substring(lastDot).ToLower();
                            // Cuts the extension at the first '?', '#', '/' or '&':
                            // '/page.aspx?x=1' gives '.aspx', while '/v1.2/index' gives '.2'
                            // because the last dot lies in a directory name.
                            int lastSlsh = sExtLower.IndexOfAny(new char[] { '?', '#', '/', '&' });
                            if (lastSlsh != -1 && lastSlsh != 0)
                            {
                                sExtLower = sExtLower.Substring(0, lastSlsh);
                            }

                            // Unlike the other aggregates, there is no zero-total check, so
                            // zero-valued records still create an extension row.
                            if (query.qi.ValuePassesWhere("extension", sExtLower))
                            {
                                hmDaily = (DailyTotalStatsRecordBase)htExtensions[sExtLower];
                                if (hmDaily == null)
                                {
                                    hmDaily = new DailyTotalStatsRecordBase();
                                    htExtensions[sExtLower] = hmDaily;
                                }

                                hmDaily.Hits += irCur.Hits;
                                // IsPageView receives the original value, not the lowercased one,
                                // and PageViews adds Hits as in fTopDirectories.
                                if (Hit.IsPageView(sReferer, query.details)) hmDaily.PageViews += irCur.Hits;
                                hmDaily.Sessions += irCur.Sessions;
                                hmDaily.Bandwidth += irCur.Bandwidth;
                            }
                        }
                    }
                }
                finally
                {
                    siUriStem.CloseForReading();
                }
            }

            CommonQueryFunctions cqf = new CommonQueryFunctions();
            // Keys become the 'Extension' column; the sorted, limited table and its footer are
            // returned through ret.
            System.Data.DataTable dtDataset = CommonQueryFunctions.HashtableToDataTable(htExtensions, "Extension");

            ret.TableData = CommonQueryFunctions.SortAndLimitDataTable(dtDataset, cqf, query);
            ret.FooterData = cqf.FinalizeAndRetrieveTable();
            query.AlreadySorted = true;
        }

    }
}
