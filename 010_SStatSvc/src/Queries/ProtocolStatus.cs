/*
 * Builds report tables of hits, page views and visits, either by HTTP status code or by status
 * code and URL for one requested code, for normal and spider traffic. Each method loads the stored
 * stats for every day from query.dateStart to query.dateEnd inclusive and sums the records that
 * pass the query's where-filter into a hashtable. It then turns the totals into a DataTable and
 * passes it to CommonQueryFunctions for sorting, limiting and footer rows. Last, it flags the
 * query as already sorted.
 */
using System;
using System.Collections;
using System.Collections.Specialized;

using EvbeDex.Common;
using RalveLia.Config.Remoting.Interfaces; using RalveLia.Config.Remoting.POCO;

using SStatSvc.Communication;

namespace SStatSvc.Queries
{
    public class ProtocolStatus
    {
        /// <summary>
        /// Per-code totals for fProtocolStatus; only Hits, PageViews and Sessions are filled in
        /// here.
        /// </summary>
        protected class ProtocolStatusQueryReturnItem
        {
            //For working with protocolstatus stats
            public int Code;
            public long Sessions;
            public long PageViews;
            public long Hits;
            public string URIStem = "";
        }

        /// <summary>
        /// Per code-and-URL totals for the two URI queries; only Hits, PageViews and Sessions are
        /// filled in here.
        /// </summary>
        protected class ProtocolDetailsQueryReturnItem
        {
            //For working with protocolstatus stats details
            public long Sessions;
            public long PageViews;
            public long Hits;
            public Double Bandwidth;
        }

        private ProtocolStatus()
        {
        }

        /// <summary>
        /// Method to return the query results for URLs by protocol status in SS2
        /// </summary>
        /// <param name="query"></param>
        /// <param name="ret"></param>
        public static void fProtocolStatusURIs(SStatSvc.Communication.StatsQuery query, ref RalveLia.Config.Remoting.POCO.QueryDataReturn ret, short statusCode)
        {
            Stats.ProtocolStatusDetailStatsItem statsItem = new SStatSvc.Stats.ProtocolStatusDetailStatsItem(query.details);
            DateTime d;
            // Keys are case-insensitive, so 'code|uri' values that differ only in letter case are
            // summed into one row, and that row shows the spelling stored first.
            Hashtable loadedData = CollectionsUtil.CreateCaseInsensitiveHashtable();
            ProtocolDetailsQueryReturnItem record;

            //Loop through the datetimes of all days to load
            for (d = query.dateStart; d <= query.dateEnd; d = d.AddDays(1))
            {
                // The same statsItem is reloaded for each day, so that day's records are summed
                // before the next Load.
                statsItem.Load(d);
                foreach (Stats.TextStatsItemRecord item in statsItem.WrapperLookup.Values)
                {
                    // Each record's Value is 'status|uri'. Splitting into at most two parts keeps
                    // any '|' inside the URI. A Value without '|' leaves values[1] missing, and
                    // reading it throws.
                    string[] values = item.Value.Split(new char[] { '|' }, 2);
                    // The code must match exactly, except that codes below 100 are matched as a
                    // prefix: statusCode 4 selects every code starting with '4', such as 403 and
                    // 404.
                    if (values[0] == statusCode.ToString() || (statusCode < 100 && values[0].StartsWith(statusCode.ToString())))
                    {
                        // The where-filter is applied to the URI part only.
                        if (query.qi.ValuePassesWhere("uristemtext", values[1]) == true)
                        {
                            // doadd marks a new record; an existing record is updated in place
                            // through the reference already stored.
                            bool doadd = false;
                            if (loadedData.ContainsKey(item.Value) == true)
                            {
                                record = (ProtocolDetailsQueryReturnItem)loadedData[item.Value];
                            }
                            else
                            {
                                record = new ProtocolDetailsQueryReturnItem();
                                doadd = true;
                            }
                            record.Hits += item.Hits;
                            record.PageViews += item.PageViews;
                            record.Sessions += item.Sessions;
                            // A new record whose totals are all zero is not stored, so it produces
                            // no row.
                            if (record.Hits == 0 && record.PageViews == 0 && record.Sessions == 0) doadd = false;
                            if (doadd)
                                loadedData[item.Value] = record;
                        }
                    }
                }
            }
            //Put the data together in a datatable for processing
            System.Data.DataTable dt = new System.Data.DataTable("results");
            // Column order matters, because the rows below are filled by index 0 to 5.
            dt.Columns.Add("ProtocolStatus", typeof(int));
            dt.Columns.Add("URIStemText");
            dt.Columns.Add("Hits", typeof(long));
            dt.Columns.Add("Views", typeof(long));
            dt.Columns.Add("Visits", typeof(long));
            dt.Columns.Add("ProtocolStatusString", typeof(string));
            foreach (string s in loadedData.Keys)
            {
                string[] values = s.Split(new char[] { '|' }, 2);
                record = (ProtocolDetailsQueryReturnItem)loadedData[s];
                System.Data.DataRow dr = dt.NewRow();
                // int.Parse throws if the status part is not numeric.
                dr[0] = int.Parse(values[0]);
                dr[1] = values[1];
                dr[2] = record.Hits;
                dr[3] = record.PageViews;
                // Visits is reported as at least 1, so a URL with hits but no counted session
                // still shows one visit.
                if (record.Sessions == 0) record.Sessions = 1;
                dr[4] = record.Sessions;
                // Stored as '@ResultCode_' plus the code, for example '@ResultCode_404', rather
                // than as a description of the code.
                dr[5] = "@ResultCode_" + values[0];
                dt.Rows.Add(dr);
            }

            // footerData is shared with the sort step, so it is finalized only after
            // SortAndLimitDataTable has run.
            CommonQueryFunctions footerData = new CommonQueryFunctions();
            ret.TableData = CommonQueryFunctions.SortAndLimitDataTable(dt, footerData, query);
            ret.FooterData = footerData.FinalizeAndRetrieveTable();
            // Tells later handling of this query that ret.TableData is already in order.
            query.AlreadySorted = true;
        }

        /// <summary>
        /// Mirrors fProtocolStatusURIs step for step but reads the spider detail stats.
        /// </summary>
        public static void fProtocolStatusURIs_Spider(SStatSvc.Communication.StatsQuery query, ref RalveLia.Config.Remoting.POCO.QueryDataReturn ret, short statusCode)
        {
            Stats.ProtocolStatusDetailStatsItem_Spider statsItem = new SStatSvc.Stats.ProtocolStatusDetailStatsItem_Spider(query.details);
            DateTime d;
            // Case-insensitive keys here too, which merge URLs that differ only in letter case.
            Hashtable loadedData = CollectionsUtil.CreateCaseInsensitiveHashtable();
            ProtocolDetailsQueryReturnItem record;

            //Loop through the datetimes of all days to load
            for (d = query.dateStart; d <= query.dateEnd; d = d.AddDays(1))
            {
                statsItem.Load(d);
                foreach (Stats.TextStatsItemRecord_Spider item in statsItem.WrapperLookup.Values)
                {
                    string[] values = item.Value.Split(new char[] { '|' }, 2);
                    // Uses the same exact-or-prefix code match as the non-spider method.
                    if (values[0] == statusCode.ToString() || (statusCode < 100 && values[0].StartsWith(statusCode.ToString())))
                    {
                        if (query.qi.ValuePassesWhere("uristemtext", values[1]) == true)
                        {
                            bool doadd = false;
                            if (loadedData.ContainsKey(item.Value) == true)
                            {
                                record = (ProtocolDetailsQueryReturnItem)loadedData[item.Value];
                            }
                            else
                            {
                                record = new ProtocolDetailsQueryReturnItem();
                                doadd = true;
                            }
                            record.Hits += item.Hits;
                            record.PageViews += item.PageViews;
                            record.Sessions += item.Sessions;
                            if (record.Hits == 0 && record.PageViews == 0 && record.Sessions == 0) doadd = false;
                            if (doadd)
                                loadedData[item.Value] = record;
                        }
                    }
                }
            }
            //Put the data together in a datatable for processing
            System.Data.DataTable dt = new System.Data.DataTable("results");
            dt.Columns.Add("ProtocolStatus", typeof(int));
            dt.Columns.Add("URIStemText");
            dt.Columns.Add("Hits", typeof(long));
            dt.Columns.Add("Views", typeof(long));
            dt.Columns.Add("Visits", typeof(long));
            dt.Columns.Add("ProtocolStatusString", typeof(string));
            foreach (string s in loadedData.Keys)
            {
                string[] values = s.Split(new char[] { '|' }, 2);
                record = (ProtocolDetailsQueryReturnItem)loadedData[s];
                System.Data.DataRow dr = dt.NewRow();
                dr[0] = int.Parse(values[0]);
                dr[1] = values[1];
                dr[2] = record.Hits;
                dr[3] = record.PageViews;
                if (record.Sessions == 0) record.Sessions = 1;
                dr[4] = record.Sessions;
                dr[5] = "@ResultCode_" + values[0];
                dt.Rows.Add(dr);
            }

            CommonQueryFunctions footerData = new CommonQueryFunctions();
            ret.TableData = CommonQueryFunctions.SortAndLimitDataTable(dt, footerData, query);
            ret.FooterData = footerData.FinalizeAndRetrieveTable();
            query.AlreadySorted = true;
        }

        /// <summary>
        /// Method to return the query results for Protocol Status in SS2
        /// </summary>
        /// <param name="query"></param>
        /// <param name="ret"></param>
        public static void fProtocolStatus(SStatSvc.Communication.StatsQuery query, ref RalveLia.Config.Remoting.POCO.QueryDataReturn ret)
        {
            SStatSvc.Stats.ProtocolStatusStatsItem statsItem = new SStatSvc.Stats.ProtocolStatusStatsItem(query.details);
            DateTime d;
            // A plain Hashtable keyed by the integer status code, since there are no text keys to
            // fold.
            Hashtable loadedData = new Hashtable();
            ProtocolStatusQueryReturnItem record;

            //Loop through the datetimes of all days to load
            for (d = query.dateStart; d <= query.dateEnd; d = d.AddDays(1))
            {
                statsItem.Load(d);
                foreach (Stats.IntStatsItemRecord item in statsItem.WrapperLookup.Values)
                {
                    // Filters on the status code itself rather than a URI.
                    if (query.qi.ValuePassesWhere("protocolstatus", item.Value) == true)
                    {
                        bool doadd = false;
                        if (loadedData.ContainsKey(item.Value) == true)
                        {
                            record = (ProtocolStatusQueryReturnItem)loadedData[item.Value];
                        }
                        else
                        {
                            record = new ProtocolStatusQueryReturnItem();
                            doadd = true;
                        }
                        record.Hits += item.Hits;
                        record.PageViews += item.PageViews;
                        record.Sessions += item.Sessions;
                        // As above, a new code with all-zero totals gets no row.
                        if (record.Hits == 0 && record.PageViews == 0 && record.Sessions == 0) doadd = false;
                        if (doadd)
                            loadedData[item.Value] = record;
                    }
                }
            }
            //Put the data together in a datatable for processing
            System.Data.DataTable dt = new System.Data.DataTable("results");
            dt.Columns.Add("ProtocolStatus", typeof(int));
            dt.Columns.Add("Hits", typeof(long));
            dt.Columns.Add("Views", typeof(long));
            dt.Columns.Add("Visits", typeof(long));
            // The keys are the int codes stored above, so the foreach cast to int holds.
            foreach (int s in loadedData.Keys)
            {
                record = (ProtocolStatusQueryReturnItem)loadedData[s];
                System.Data.DataRow dr = dt.NewRow();
                dr[0] = s;
                dr[1] = record.Hits;
                dr[2] = record.PageViews;
                // Visits is reported as at least 1, as in the URI queries.
                if (record.Sessions == 0) record.Sessions = 1;
                dr[3] = record.Sessions;
                dt.Rows.Add(dr);
            }

            CommonQueryFunctions footerData = new CommonQueryFunctions();
            ret.TableData = CommonQueryFunctions.SortAndLimitDataTable(dt, footerData, query);
            ret.FooterData = footerData.FinalizeAndRetrieveTable();
            query.AlreadySorted = true;
        }
    }

}
