/*
 * Sums per-URI optimization stats over the query range for normal or spider traffic; the public
 * method called decides which stats item is read. Each record is kept only if it matches the
 * extension list or, optionally, is a directory hit, has non-zero counters and passes the where
 * clause on its lowercased stem. With a spider filter, spider records must also carry that
 * spider's id. Totals are keyed by the lowercased stem, so stems that differ only in case, or only
 * in a default document when combining, merge into one row. CommonQueryFunctions then sorts the
 * table, limits it and builds the footer.
 */
using System;
using System.Collections;
using System.Data;
using EvbeDex.Common;
using RalveLia.Config.Remoting.POCO;
using SStatSvc.Communication;
using SStatSvc.LogFiles.Smarter;
using SStatSvc.LogFiles.Smarter.Lookups;
using SStatSvc.Stats;

namespace SStatSvc.Queries
{
    /// <summary>
    /// Optimization reports: bandwidth in and out and the time taken per URI stem, picked by
    /// extension like the URI reports.
    /// </summary>
    public class UriOptimization
    {
        private UriOptimization()
        {
        }

        public static void fUriOptimizationQueryByExtension(StatsQuery query, ref QueryDataReturn ret, string[] extensions, bool countDefaultDocs, bool combineDefaultDocs)
        {
            UriOptimizationQuery(query, ref ret, new UriOptimizationStatsItem(query.details), extensions, countDefaultDocs, combineDefaultDocs);
        }

        public static void fUriOptimizationQueryByExtension_Spider(StatsQuery query, ref QueryDataReturn ret, string[] extensions, bool countDefaultDocs, bool combineDefaultDocs)
        {
            UriOptimizationQuery(query, ref ret, new UriOptimizationStatsItem_Spider(query.details), extensions, countDefaultDocs, combineDefaultDocs);
        }

        /// <summary>
        /// Totals per lowercased URI stem over the range. Bandwidth is in KB; TimeTaken is the
        /// average milliseconds per hit.
        /// </summary>
        private static void UriOptimizationQuery(StatsQuery query, ref QueryDataReturn ret, DailyTotalStatsBandwidthSplitBase stats, string[] extensions, bool countDefaultDocs, bool combineDefaultDocs)
        {
            // spiderID is used only when ls is set, and then it is replaced with the filter's id
            // for each day.
            int spiderID = int.MinValue;
            string spiderFilter = CommonQueryFunctions.GetSpiderFilter(query);
            // The lookup is made only when a spider filter is given and the item reads spider
            // stats; a null ls means spider ids are not checked.
            LookupSupport ls = spiderFilter.Length > 0 && stats is UriOptimizationStatsItem_Spider ? new LookupSupport(query.details) : null;

            Hashtable totals = new Hashtable();
            for (DateTime day = query.dateStart; day <= query.dateEnd; day = day.AddDays(1))
            {
                if (ls != null)
                {
                    ls.Day = day;
                    // The lookup is set per day, so the filter's id is fetched again for each day
                    // before that day's records are compared.
                    spiderID = ls.SpiderBots.GetIndexNoAdd(spiderFilter);
                }
                try
                {
                    // With the base class reader, a day with no month file or no entry leaves no
                    // reader, so ReadOne returns null at once and the day adds nothing.
                    stats.Clear();
                    stats.OpenForReading(day);
                    DailyTotalStatsBandwidthSplitRecordBase rec;
                    while ((rec = stats.ReadOne()) != null)
                    {
                        string uri;
                        long timeTaken;
                        if (rec is UriOptimizationStatsItemRecord_Spider)
                        {
                            UriOptimizationStatsItemRecord_Spider srec = (UriOptimizationStatsItemRecord_Spider)rec;
                            // Spider records from other spiders are dropped only while a spider
                            // filter is active.
                            if (ls != null && srec.spiderID != spiderID)
                                continue;
                            uri = srec.uri;
                            timeTaken = srec.timeTakenMS;
                        }
                        else
                        {
                            uri = ((UriOptimizationStatsItemRecord)rec).uri;
                            timeTaken = ((UriOptimizationStatsItemRecord)rec).timeTakenMS;
                        }

                        string uriLower = uri.ToLower();
                        // Default documents are trimmed before the extension test, so a trimmed
                        // stem can then pass only as a directory hit.
                        if (combineDefaultDocs)
                            uriLower = Hit.TrimDefaultDocuments(uriLower, query.details);
                        // A null extensions list accepts every stem; an empty array accepts none,
                        // except directory hits when countDefaultDocs is set.
                        bool valid = (extensions == null);
                        if (!valid)
                        {
                            foreach (string ext in extensions)
                            {
                                // The stem is lowercased, so only lowercase extensions can match.
                                if (uriLower.EndsWith(ext))
                                {
                                    valid = true;
                                    break;
                                }
                            }
                        }
                        if (!valid && countDefaultDocs && Hit.IsDirectoryHit(uriLower))
                            valid = true;
                        // A record is dropped when hits, sessions and both bandwidths are all
                        // zero; page views are not part of this test.
                        if (!valid || rec.Hits + rec.Sessions + rec.BandwidthIn + rec.BandwidthOut == 0 || !query.qi.ValuePassesWhere("uristemtext", uriLower))
                            continue;

                        UriOptimizationStatsItemRecord total = (UriOptimizationStatsItemRecord)totals[uriLower];
                        if (total == null)
                        {
                            total = new UriOptimizationStatsItemRecord();
                            total.uri = uriLower;
                            totals[uriLower] = total;
                        }
                        total.Hits += rec.Hits;
                        total.PageViews += rec.PageViews;
                        total.Sessions += rec.Sessions;
                        total.BandwidthIn += rec.BandwidthIn;
                        total.BandwidthOut += rec.BandwidthOut;
                        // Time is summed here and divided by hits only when the table is built.
                        total.timeTakenMS += timeTaken;
                    }
                }
                finally
                {
                    stats.CloseForReading();
                }
            }

            DataTable dt = new DataTable("results");
            dt.Columns.Add("URIStemText", typeof(string));
            dt.Columns.Add("Hits", typeof(long));
            dt.Columns.Add("Views", typeof(long));
            dt.Columns.Add("Visits", typeof(long));
            dt.Columns.Add("BandwidthIn", typeof(double));
            dt.Columns.Add("BandwidthOut", typeof(double));
            dt.Columns.Add("TimeTaken", typeof(long));
            foreach (UriOptimizationStatsItemRecord total in totals.Values)
            {
                // Time taken is total milliseconds over total hits, truncated; for example, 1000
                // ms over 4 hits gives 250, and 0 hits gives 0.
                dt.Rows.Add(new object[] { total.uri, (long)total.Hits, (long)total.PageViews, (long)total.Sessions,
                    MathFunctions.BytesToKBytes(total.BandwidthIn), MathFunctions.BytesToKBytes(total.BandwidthOut),
                    total.Hits > 0 ? total.timeTakenMS / total.Hits : 0L });
            }

            CommonQueryFunctions cqf = new CommonQueryFunctions();
            ret.TableData = CommonQueryFunctions.SortAndLimitDataTable(dt, cqf, query);
            ret.FooterData = cqf.FinalizeAndRetrieveTable();
            query.AlreadySorted = true;
        }
    }
}
