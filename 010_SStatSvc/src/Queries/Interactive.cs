/*
 * Answers interactive report queries about one page, file or client IP, or about session quality,
 * for a date range. Most methods strip single quotes from query.qi.paramValues[4] to get their
 * target. They then walk each day from dateStart to dateEnd inclusive, set the lookups to that day
 * and resolve the target to that day's ID. Next they scan either stored session records
 * (SessionFileReader) or individual hits (SmarterLogFile), skipping excluded host headers and IPs.
 * Counts gather in hash tables keyed by display text, are copied into a DataTable named "results",
 * and most methods pass that table through CommonQueryFunctions.SortAndLimitDataTable before
 * filling ret.TableData and ret.FooterData.
 */
using System;
using EvbeDex.Common;
using SStatSvc.LogFiles.Smarter;
using SStatSvc.LogFiles.Smarter.Lookups;
using SStatSvc.Stats;
using SStatSvc.Communication;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Text;
using SStatSvc.Geo;
using RalveLia.Config.Remoting.Interfaces; using RalveLia.Config.Remoting.POCO;
using SStatSvc.Utility;

namespace SStatSvc.Queries
{

    /// <summary>
    /// Every method is static and keeps all its state in locals, so each call builds its own
    /// lookups, readers, hash tables and result table from the StatsQuery it is given.
    /// </summary>
    public class Interactive
	{
        #region TEMP DATA HOLDER CLASSES
        /// <summary>
        /// Mutable counter stored as a hash table value. Because it is a class, `item.PageViews++`
        /// on the retrieved reference updates the stored entry without writing it back. Despite the
        /// field name, callers use it for visits, query-string counts and referrer counts.
        /// </summary>
        protected class QueryReturnItem
        {
            public String Text;
            /// <summary>
            /// A new item is created on the first sighting of a key and incremented straight away,
            /// so every stored count is at least 1.
            /// </summary>
            public long PageViews = 0;
        }
        /// <summary>
        /// Used by fTopFilesByIP and fTopIPsByFile, which increment Counter1 and copy it into their
        /// Hits column.
        /// </summary>
        protected class QueryDataItem2
        {
            public String Text;
            public long Counter1 = 0;
            public long Counter2 = 0;
        }
        #endregion

        #region QUERIES
        /// <summary>
        /// Counts how often each single query-string item came with the target page. Every position
        /// in a session path that equals the page counts, so repeat views count again. Example:
        /// path [5, 7, 5] for page 5 with query items [[1,2], [], [1]] gives item 1 a count of 2
        /// and item 2 a count of 1.
        /// </summary>
        public static void fTopQueriesByPage(StatsQuery query, ref QueryDataReturn ret)
        {
            Log.TraceBC("InteractiveQuery.fTopQueriesByPage", -99, "", 0);
            LookupSupport qs;
            DateTime dt;
            // Keyed by query-string item text, so the same text seen on different days merges into
            // one row even if its ID differs between days.
            Hashtable queries = new Hashtable();
            QueryReturnItem item;
            DataTable dataReturn;
            DataRow drow;
            string pageQuery = "";

            // One LookupSupport serves the whole range; the loop only reassigns its Day, so every
            // ID below belongs to the day currently being scanned.
            qs = new LookupSupport(query.details);
            var sr = new SessionFileReader();

            // Get URIStem or wildcard
            pageQuery = (string)query.qi.paramValues[4];
            // Only a value that both starts and ends with a single quote is stripped. Example:
            // "'/index.aspx'" becomes "/index.aspx", while "/index.aspx" passes through unchanged.
            if ((pageQuery.StartsWith("'") && pageQuery.EndsWith("'"))) //Its a quoted string, remove the surrounding quotes
            {
                pageQuery = pageQuery.Substring(1, pageQuery.Length - 2);
            }

            // Inclusive loop: a range from the 1st to the 3rd runs three times. If dateStart is
            // after dateEnd the body never runs, and an empty results table is still sorted and
            // returned.
            for (dt = query.dateStart; dt <= query.dateEnd; dt = dt.AddDays(1))
            {
                qs.Day = dt;
                // The page is looked up again after Day changes. A result of -1 means the page is
                // unknown for that day, and the whole day is skipped without loading its session
                // file.
                int pageID = qs.URIStems.GetIndexNoAdd(pageQuery);

                if (pageID != -1)
                {
                    try
                    {
                        // A failed load is only traced. The foreach below still runs over whatever
                        // AllSessionValues holds.
                        sr.Load(dt, query.details);
                    }
                    catch (Exception ex)
                    {
                        Log.Trace(ex);
                    }

                    // Sessions are filtered by host header text and client IP ID before any path
                    // is examined.
                    foreach (SessionItemRecord sess in sr.AllSessionValues)
                    {
                        // Check exclusions
                        if (!query.details.ExcludeHostHeader(qs.Hosts.GetValue(sess.HostID)) &&
                            !query.details.ExcludeIP(sess.ClientIPID))
                        {
                            // An index loop is needed because URIStemQueryItems runs parallel to
                            // URIStemPath: entry pathIndex holds the query-item IDs logged for
                            // that same path step.
                            for (var pathIndex = 0; pathIndex < sess.URIStemPath.Count; pathIndex++)
                            {
                                //When a page is found in the path, we add it to the url index item
                                if ((int)sess.URIStemPath[pathIndex] == pageID)
                                {
                                    //Add the query string(s) for this URIStem
                                    foreach (int i in (int[])sess.URIStemQueryItems[pathIndex])
                                    {
                                        // Each query-item ID is turned back into text for the
                                        // current day; the text, not the ID, becomes the key.
                                        string qString = qs.QueryStringItems.GetValue(i);
                                        if (qString.Length > 0) //Dont count blanks
                                        {
                                            // The Hashtable indexer returns null for a missing
                                            // key, and that null is how a first sighting is
                                            // detected.
                                            item = (QueryReturnItem)queries[qString];
                                            if (item == null)
                                            {
                                                item = new QueryReturnItem();
                                                queries[qString] = item;
                                            }
                                            item.PageViews++;
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            // The output column is named Visits, but the value is the number of path occurrences
            // that carried the item, not distinct sessions.
            dataReturn = new DataTable("results");
            dataReturn.Columns.Add("QueryItem", typeof(string));
            dataReturn.Columns.Add("Visits", typeof(long));

            // Hashtable enumeration order is unspecified. Row order comes only from
            // SortAndLimitDataTable below.
            foreach (string lKey in queries.Keys)
            {
                item = (QueryReturnItem)queries[lKey];
                drow = dataReturn.NewRow();
                drow[0] = lKey;
                drow[1] = item.PageViews;
                dataReturn.Rows.Add(drow);
            }

            //Sort return items & finalize summaries
            var Summaries = new CommonQueryFunctions();
            // Summaries goes to SortAndLimitDataTable before FinalizeAndRetrieveTable is called,
            // so keep this order. The helper's return value replaces dataReturn, so the sorted and
            // limited table is what gets returned.
            dataReturn = CommonQueryFunctions.SortAndLimitDataTable(dataReturn, Summaries, query);
            ret.TableData = dataReturn;
            ret.FooterData = Summaries.FinalizeAndRetrieveTable();
        }

        /// <summary>
        /// Like fTopQueriesByPage, but it counts whole query strings. At each occurrence of the
        /// page, that step's query items are sorted and joined with '&amp;'. Example: items "b=2"
        /// and "a=1" become the key "a=1&amp;b=2", whatever order they were logged in, so the same
        /// combination logged in different orders lands in one row.
        /// </summary>
        public static void fTopFullQueriesByPage(StatsQuery query, ref QueryDataReturn ret)
        {
            Log.TraceBC("InteractiveQuery.fTopFullQueriesByPage", -99, "", 0);
            LookupSupport qs;
            DateTime dt;
            Hashtable queries = new Hashtable();
            QueryReturnItem item;
            DataTable dataReturn;
            DataRow drow;
            string pageQuery = "";
            SessionFileReader sr;
            // Both buffers are allocated once and reused for every page occurrence; they are reset
            // at the start of each occurrence so no items leak from the previous one.
            var qItems = new ArrayList(20);
            var sbQString = new StringBuilder(200);

            qs = new LookupSupport(query.details);
            sr = new SessionFileReader();

            // Get URIStem or wildcard
            pageQuery = (string)query.qi.paramValues[4];
            if ((pageQuery.StartsWith("'") && pageQuery.EndsWith("'"))) //Its a quoted string, remove the surrounding quotes
            {
                pageQuery = pageQuery.Substring(1, pageQuery.Length - 2);
            }

            // Loop through all dates in range
            for (dt = query.dateStart; dt <= query.dateEnd; dt = dt.AddDays(1))
            {
                qs.Day = dt;
                int pageID = qs.URIStems.GetIndexNoAdd(pageQuery);

                if (pageID != -1)
                {
                    try
                    {
                        sr.Load(dt, query.details);
                    }
                    catch (Exception ex)
                    {
                        Log.Trace(ex);
                    }

                    foreach (SessionItemRecord sess in sr.AllSessionValues)
                    {
                        // Check exclusions
                        if (!query.details.ExcludeHostHeader(qs.Hosts.GetValue(sess.HostID)) &&
                            !query.details.ExcludeIP(sess.ClientIPID))
                        {
                            for (var pathIndex = 0; pathIndex < sess.URIStemPath.Count; pathIndex++)
                            {
                                //When a page is found in the path, we add it to the query item
                                if ((int)sess.URIStemPath[pathIndex] == pageID)
                                {
                                    //Add the query string(s) for this URIStem
                                    qItems.Clear();
                                    // Setting Length to 0 empties the builder but keeps its
                                    // capacity.
                                    sbQString.Length = 0;
                                    foreach (int i in (int[])sess.URIStemQueryItems[pathIndex])
                                    {
                                        string queryItem = qs.QueryStringItems.GetValue(i);
                                        qItems.Add(queryItem);
                                    }

                                    // Sort and build query string
                                    qItems.Sort();
                                    foreach (string qi in qItems)
                                    {
                                        // The separator goes only between items, never before the
                                        // first, so a single item produces a key with no '&'.
                                        if (sbQString.Length > 0)
                                        {
                                            sbQString.Append('&');
                                        }
                                        sbQString.Append(qi);
                                    }

                                    // Retrieve query string value
                                    string qString = sbQString.ToString();

                                    // Track query string
                                    if (qString.Length > 0) //Dont count blanks
                                    {
                                        // Blank joined strings are skipped, so a page occurrence
                                        // with no query items adds nothing.
                                        item = (QueryReturnItem)queries[qString];
                                        if (item == null)
                                        {
                                            item = new QueryReturnItem();
                                            queries[qString] = item;
                                        }
                                        item.PageViews++;
                                    }
                                }
                            }
                        }
                    }
                }
            }
            // As in fTopQueriesByPage, the Visits column counts page occurrences with that
            // combination, not sessions.
            dataReturn = new DataTable("results");
            dataReturn.Columns.Add("QueryItem", typeof(string));
            dataReturn.Columns.Add("Visits", typeof(long));

            foreach (string lKey in queries.Keys)
            {
                item = (QueryReturnItem)queries[lKey];
                drow = dataReturn.NewRow();
                drow[0] = lKey;
                drow[1] = item.PageViews;
                dataReturn.Rows.Add(drow);
            }

            //Sort return items & finalize summaries
            var Summaries = new CommonQueryFunctions();
            dataReturn = CommonQueryFunctions.SortAndLimitDataTable(dataReturn, Summaries, query);
            ret.TableData = dataReturn;
            ret.FooterData = Summaries.FinalizeAndRetrieveTable();
        }
        #endregion

        #region ENTRYEXITPAGES

        /// <summary>
        /// For each session whose path contains the target page anywhere, the first path entry that
        /// Hit.IsPageView accepts is counted as that session's entry page. A session adds at most
        /// one count. Example: if IsPageView rejects the first entry of [logo.gif, home.aspx,
        /// target.aspx] and accepts the second, home.aspx gains one visit.
        /// </summary>
        public static void fTopEntryPagesByPage(StatsQuery query, ref QueryDataReturn ret)
        {
            LookupSupport qs;
            DateTime dt;
            Hashtable urls = new Hashtable();
            QueryReturnItem item;
            DataTable dataReturn;
            DataRow drow;
            string pageQuery = "";

            qs = new LookupSupport(query.details);
            var sr = new SessionFileReader();

            // Get URIStem or wildcard
            pageQuery = (string)query.qi.paramValues[4];
            if ((pageQuery.StartsWith("'") && pageQuery.EndsWith("'"))) //Its a quoted string, remove the surrounding quotes
            {
                pageQuery = pageQuery.Substring(1, pageQuery.Length - 2);
            }

            for (dt = query.dateStart; dt <= query.dateEnd; dt = dt.AddDays(1))
            {
                qs.Day = dt;
                int pageID = qs.URIStems.GetIndexNoAdd(pageQuery);

                if (pageID != -1)
                {
                    try
                    {
                        sr.Load(dt, query.details);
                    }
                    catch (Exception ex)
                    {
                        Log.Trace(ex);
                    }

                    foreach (SessionItemRecord sess in sr.AllSessionValues)
                    {
                        // Check exclusions
                        if (!query.details.ExcludeHostHeader(qs.Hosts.GetValue(sess.HostID)) &&
                            !query.details.ExcludeIP(sess.ClientIPID))
                        {
                            //Find the matching page & only tally entry pages
                            bool hasPage = false;
                            // A first pass only tests whether the page is present; break stops at
                            // the first match because the position does not matter here.
                            foreach (int id in sess.URIStemPath)
                            {
                                if (id == pageID)
                                {
                                    hasPage = true;
                                    break;
                                }
                            }
                            if (hasPage)
                            {
                                //By not using PathString, we don't have to do a DB lookup for the path, no need since we just need the first viewable page
                                string lEntryPage = "";
                                // The second pass starts again from the beginning of the path, so
                                // the entry page can be the target page itself when it is the
                                // first page view.
                                foreach (int id in sess.URIStemPath)
                                {
                                    string lTemp = qs.URIStems.GetValue(id);
                                    if (Hit.IsPageView(lTemp, query.details) == true)
                                    {
                                        lEntryPage = lTemp;
                                        break;
                                    }
                                }
                                // Sessions whose path holds no entry that IsPageView accepts add
                                // nothing to the table.
                                if (lEntryPage != "") //Dont count blanks
                                {
                                    item = (QueryReturnItem)urls[lEntryPage];
                                    if (item == null)
                                    {
                                        item = new QueryReturnItem();
                                        urls[lEntryPage] = item;
                                    }
                                    item.PageViews++;
                                }
                            }
                        }
                    }
                }
            }
            // The key is stem text, so one page reached on several days gives a single row.
            dataReturn = new DataTable("results");
            dataReturn.Columns.Add("URIStemText", typeof(string));
            dataReturn.Columns.Add("Visits", typeof(long));

            foreach (string lKey in urls.Keys)
            {
                item = (QueryReturnItem)urls[lKey];
                drow = dataReturn.NewRow();
                drow[0] = lKey;
                drow[1] = item.PageViews;
                dataReturn.Rows.Add(drow);
            }

            //Sort return items & finalize summaries
            var Summaries = new CommonQueryFunctions();
            dataReturn = CommonQueryFunctions.SortAndLimitDataTable(dataReturn, Summaries, query);
            ret.TableData = dataReturn;
            ret.FooterData = Summaries.FinalizeAndRetrieveTable();
        }
        #endregion

        #region IPGRAPHS
        /// <summary>
        /// Works in two passes. Pass one reads each day's raw hits and sums BytesReceived plus
        /// BytesSent per SessionID, for hits on the target page only. Pass two loads session
        /// records for every day and, for sessions found in pass one, adds the page bytes and the
        /// session's whole Bandwidth to per-IP totals. The output lists IP text, page bandwidth and
        /// total bandwidth in kilobytes.
        /// </summary>
        public static void fTopIPBandwidthByPage(StatsQuery query, ref QueryDataReturn ret)
        {

            new Hashtable();
            LookupSupport qs;
            DateTime dt;
            DataTable dataReturn;
            DataRow drow;
            string pageQuery = "";
            SessionFileReader sr;
            SmarterLogFile slf;
            // SessionID mapped to the summed bytes of that session's hits on the target page,
            // stored as boxed doubles.
            var sessionBytes = new Hashtable();
            // Client IP ID mapped to the total of target-page bytes over all its matching
            // sessions.
            var ipBytes = new Hashtable();
            // Client IP ID mapped to the sum of the whole Bandwidth of those same sessions.
            var ipTotalBytes = new Hashtable();

            qs = new LookupSupport(query.details);
            sr = new SessionFileReader();

            // Get URIStem or wildcard
            pageQuery = (string)query.qi.paramValues[4];
            if ((pageQuery.StartsWith("'") && pageQuery.EndsWith("'"))) //Its a quoted string, remove the surrounding quotes
            {
                pageQuery = pageQuery.Substring(1, pageQuery.Length - 2);
            }
            // One SmarterLogFile is created for the whole range and opened and closed again for
            // each day.
            slf = new SmarterLogFile(query.details, qs, query.details.FullSmarterLogPath);

            // Loop through all date in range
            for (dt = query.dateStart; dt <= query.dateEnd; dt = dt.AddDays(1))
            {
                qs.Day = dt;
                int pageID = qs.URIStems.GetIndexNoAdd(pageQuery);

                if (pageID != -1)
                {
                    try
                    {
                        // Any exception in the open or the reads ends that day's scan with no
                        // trace. Sums already added for that day stay in sessionBytes.
                        slf.Open(dt, FileAccess.Read);
                        Hit h;
                        do
                        {
                            // A null entry marks the end of the day's file and ends the do-while.
                            h = slf.ReadSmarterLogEntry();
                            if (h != null)
                            {
                                if (h.URIStemID == pageID)
                                {
                                    // The first hit of a session finds null and starts from 0.
                                    // Example: hits of 1200 received + 3000 sent and then 500 +
                                    // 800 give 5500 for that session.
                                    object bytes = sessionBytes[h.SessionID];
                                    if (bytes == null)
                                    {
                                        bytes = (double)0;
                                    }
                                    bytes = ((double)(h.BytesReceived + h.BytesSent + (double)bytes));
                                    sessionBytes[h.SessionID] = bytes;
                                }
                            }
                        } while (h != null);
                        slf.Close();
                    }
                    catch
                    {
                    }

                }
            }

            // Loop through all dates in range
            for (dt = query.dateStart; dt <= query.dateEnd; dt = dt.AddDays(1))
            {
                // Pass two does not check pageID, because membership in sessionBytes already
                // limits it to sessions that hit the page.
                qs.Day = dt;

                try
                {
                    // As in pass one, a failed load is traced and the loop runs over whatever
                    // AllSessionValues then holds.
                    sr.Load(dt, query.details);
                }
                catch (Exception ex)
                {
                    Log.Trace(ex);
                }

                foreach (SessionItemRecord si in sr.AllSessionValues)
                {
                    // Check exclusions
                    if (!query.details.ExcludeHostHeader(qs.Hosts.GetValue(si.HostID)) &&
                        !query.details.ExcludeIP(si.ClientIPID) &&
                        sessionBytes.ContainsKey(si.SessionID) == true)
                    {
                        // Whole-session bandwidth comes from the session record, not from the hits
                        // summed in pass one.
                        object bytes = ipTotalBytes[si.ClientIPID];
                        if (bytes == null)
                        {
                            bytes = (double)0;
                        }
                        bytes = ((double)si.Bandwidth + (double)bytes);
                        ipTotalBytes[si.ClientIPID] = bytes;

                        bytes = ipBytes[si.ClientIPID];
                        if (bytes == null)
                        {
                            bytes = (double)0;
                        }
                        // Page bytes come from pass one, keyed by the same SessionID, so pass-two
                        // sessions are matched to pass-one sums by ID only.
                        bytes = ((double)sessionBytes[si.SessionID] + (double)bytes);
                        ipBytes[si.ClientIPID] = bytes;

                    }
                }
            }
            dataReturn = new DataTable("results");
            dataReturn.Columns.Add("IP", typeof(string));
            dataReturn.Columns.Add("Bandwidth", typeof(double));
            dataReturn.Columns.Add("TotalBandwidth", typeof(double));

            // Rows are built from ipBytes, so only IPs with at least one matching session appear;
            // each key is cast to long and turned into IP text for the current Day.
            foreach (DictionaryEntry lKey in ipBytes)
            {
                drow = dataReturn.NewRow();
                drow[0] = qs.ClientIPs.GetValue((long)lKey.Key);
                object temp = ipBytes[lKey.Key];
                if (temp == null)
                {
                    drow[1] = 0;
                }
                else
                {
                    // BytesToKBytes turns the byte sum into kilobytes for display.
                    drow[1] = MathFunctions.BytesToKBytes((double)temp);
                }
                temp = ipTotalBytes[lKey.Key];
                if (temp == null)
                {
                    drow[2] = 0;
                }
                else
                {
                    drow[2] = MathFunctions.BytesToKBytes((double)temp);
                }
                // The two figures come from different sources, so the total is raised to at least
                // the page figure. Example: page 12.0 KB and total 10.5 KB give a total of 12.0
                // KB.
                if ((double)drow[2] < (double)drow[1])
                {
                    drow[2] = drow[1];
                }
                // A row with zero page bandwidth is created but never added, so it is dropped.
                if ((double)drow[1] > 0)
                {
                    dataReturn.Rows.Add(drow);
                }
            }
            // The three tables are emptied once the rows have been built.
            sessionBytes.Clear();
            ipBytes.Clear();
            ipTotalBytes.Clear();

            //Sort return items & finalize summaries
            var Summaries = new CommonQueryFunctions();
            dataReturn = CommonQueryFunctions.SortAndLimitDataTable(dataReturn, Summaries, query);
            ret.TableData = dataReturn;
            ret.FooterData = Summaries.FinalizeAndRetrieveTable();
        }
        #endregion

        #region ORPHANSESSIONS
        /// <summary>
        /// Builds a fixed eight-row count summary of the session records in the range; it has no
        /// target parameter. Each session that passes the exclusions adds to the total and then to
        /// some of: no entry page view, began before the range, ended after it, repeated SessionID,
        /// spanning midnight, empty path. Valid sessions are those with a non-empty path, a first
        /// sighting of their ID and no start before the range.
        /// </summary>
        public static void fOrphanSessions(StatsQuery query, ref QueryDataReturn ret)
        {

            new Hashtable();
            var qs = new LookupSupport(query.details);
            DateTime dt;
            DataTable dataReturn;
            DataRow drow;
            var sr = new SessionFileReader();
            new SmarterLogFile(query.details, qs, query.details.FullSmarterLogPath);
            var sessionItems = new Hashtable();
            var sessionItems2 = new Hashtable();
            var midnightRollovers = new Hashtable();
            int totalSessions = 0;
            int dupSessions = 0;
            int validSessions = 0;
            int pastSessions = 0;
            int curerntSessions = 0;
            int noPageViews = 0;
            // A second, ID-based URIStem lookup is needed because EntryPage takes it. Its Day is
            // moved in step with the LookupSupport's Day.
            var URIStemLookup = LookupSupport.GetURIStemLookup_ByID(query.details);

            // Loop through all date in range
            for (dt = query.dateStart; dt <= query.dateEnd; dt = dt.AddDays(1))
            {
                qs.Day = dt;
                URIStemLookup.Day = dt;

                try
                {
                    sr.Load(dt, query.details);
                }
                catch (Exception ex)
                {
                    Log.Trace(ex);
                }

                foreach (SessionItemRecord si in sr.AllSessionValues)
                {
                    // Check exclusions
                    if (!query.details.ExcludeHostHeader(qs.Hosts.GetValue(si.HostID)) &&
                        !query.details.ExcludeIP(si.ClientIPID))
                    {
                        // Starts true and is cleared by an early start or a repeated ID; it is
                        // read only when the path is non-empty.
                        bool addToValidSessions = true;

                        totalSessions++;
                        // A session whose EntryPage text is empty is counted under "Sessions with
                        // no views", whatever else applies to it.
                        if (si.EntryPage(URIStemLookup, query.details).Length == 0)
                        {
                            noPageViews++;
                        }

                        // Only dates are compared, so times of day are ignored. Because of the
                        // else, a session that both began before and ended after the range is
                        // counted only as before.
                        if (si.SessionBegin.Date < query.dateStart.Date)
                        {
                            addToValidSessions = false;
                            pastSessions++;
                        }
                        else if (si.SessionEnd.Date > query.dateEnd.Date)
                        {
                            curerntSessions++;
                        }

                        // sessionItems2 remembers every ID across all days. The mark is written
                        // after this check, so the first sighting is never a duplicate and each
                        // later one is.
                        if (sessionItems2.ContainsKey(si.SessionID))
                        {
                            dupSessions++;
                            addToValidSessions = false;
                        }

                        sessionItems2[si.SessionID] = 1;

                        // Keyed by SessionID, so an ID seen on several days that spans midnight is
                        // counted once in midnightRollovers.
                        if (si.SessionBegin.Date != si.SessionEnd.Date)
                        {
                            midnightRollovers[si.SessionID] = 1;
                        }

                        // sessionItems collects IDs seen with an empty path. A later record with
                        // that ID and a non-empty path overwrites its value but keeps the key, and
                        // the record is not counted as valid. Example: ID 42 empty on day 1 and
                        // with 3 steps on day 2 gives one empty session and one duplicate.
                        if (si.URIStemPath.Count == 0)
                        {
                            sessionItems[si.SessionID] = 0;
                        }
                        else if (sessionItems.ContainsKey(si.SessionID))
                        {
                            sessionItems[si.SessionID] = si.URIStemPath.Count;
                        }
                        else if (addToValidSessions)
                        {
                            validSessions++;
                        }
                    }
                }

                new Hashtable(sessionItems.Count);
            }

            // Rows go in a fixed order here, but the final order is whatever SortAndLimitDataTable
            // produces.
            dataReturn = new DataTable("results");
            dataReturn.Columns.Add("Category", typeof(string));
            dataReturn.Columns.Add("Count", typeof(long));
            drow = dataReturn.NewRow();
            drow[0] = "Sessions";
            drow[1] = totalSessions;
            dataReturn.Rows.Add(drow);

            drow = dataReturn.NewRow();
            drow[0] = "Valid Sessions";
            drow[1] = validSessions;
            dataReturn.Rows.Add(drow);

            drow = dataReturn.NewRow();
            drow[0] = "Sessions that started before range";
            drow[1] = pastSessions;
            dataReturn.Rows.Add(drow);

            drow = dataReturn.NewRow();
            drow[0] = "Sessions that ended after range";
            drow[1] = curerntSessions;
            dataReturn.Rows.Add(drow);

            drow = dataReturn.NewRow();
            drow[0] = "Empty sessions";
            // The count of distinct IDs ever seen with an empty path, whatever their values became
            // later.
            drow[1] = sessionItems.Count;
            dataReturn.Rows.Add(drow);

            drow = dataReturn.NewRow();
            drow[0] = "Duplicate sessions";
            drow[1] = dupSessions;
            dataReturn.Rows.Add(drow);

            drow = dataReturn.NewRow();
            drow[0] = "Sessions over midnight";
            drow[1] = midnightRollovers.Count;
            dataReturn.Rows.Add(drow);

            drow = dataReturn.NewRow();
            drow[0] = "Sessions with no views";
            drow[1] = noPageViews;
            dataReturn.Rows.Add(drow);

            //Sort return items & finalize summaries
            var Summaries = new CommonQueryFunctions();
            dataReturn = CommonQueryFunctions.SortAndLimitDataTable(dataReturn, Summaries, query);
            ret.TableData = dataReturn;
            ret.FooterData = Summaries.FinalizeAndRetrieveTable();
        }
        #endregion

        #region REFERRING_SITES

        /// <summary>
        /// Reports referrers for visits that include the target page. Session records pick out the
        /// sessions with the page, and that day's hit log then gives each session one referrer. The
        /// referrer of the session's first page-view hit is used if there is one; otherwise the
        /// first hit's referrer. Each session adds one count on each day it is found.
        /// </summary>
        public static void fTopReferrersByPage(StatsQuery query, ref QueryDataReturn ret)
        {
            LookupSupport qs;
            DateTime dt;
            Hashtable metaData = new Hashtable();
            QueryReturnItem item;
            DataTable dataReturn;
            DataRow drow;
            string pageQuery = "";

            qs = new LookupSupport(query.details);
            var sr = new SessionFileReader();

            // Get URIStem or wildcard
            pageQuery = (string)query.qi.paramValues[4];
            if ((pageQuery.StartsWith("'") && pageQuery.EndsWith("'"))) //Its a quoted string, remove the surrounding quotes
            {
                pageQuery = pageQuery.Substring(1, pageQuery.Length - 2);
            }
            SmarterLogFile slf = new SmarterLogFile(query.details, qs, query.details.FullSmarterLogPath);

            for (dt = query.dateStart; dt <= query.dateEnd; dt = dt.AddDays(1))
            {
                qs.Day = dt;

                //This hashtable holds all session and its bytes that contain the specified page
                Hashtable hsSessions = new Hashtable();

                int pageID = qs.URIStems.GetIndexNoAdd(pageQuery);
                if (pageID != -1)
                {
                    try
                    {
                        sr.Load(dt, query.details);
                    }
                    catch (Exception ex)
                    {
                        Log.Trace(ex);
                    }

                    //We need to find our page first
                    hsSessions.Clear();
                    // This pass applies no exclusions. They are applied in the hit scan below, so
                    // an excluded session never gets a referrer and is never counted.
                    foreach (SessionItemRecord sess in sr.AllSessionValues)
                    {
                        //Check each index to see if the page exists
                        foreach (int id in sess.URIStemPath)
                        {
                            if (id == pageID)
                            {
                                // Break after the first match gives one Add per session record
                                // however often the page appears in its path.
                                hsSessions.Add(sess.SessionID, 1);
                                break;
                            }
                        }
                    }
                    //--- Then look at the specific log file to see what other pages they viewed

                    //Keep track of the referrers & url strings
                    Hashtable hsReferrers = new Hashtable(hsSessions.Count);
                    Hashtable hsPages = new Hashtable(hsSessions.Count);

                    // When no session matched, the day's hit log is not opened.
                    if (hsSessions.Count > 0)
                    {
                        // Unlike the hit scans in other methods, this open and these reads are not
                        // in a try, so an exception here ends the whole query.
                        slf.Open(dt, FileAccess.Read);
                        Hit h;
                        do
                        {
                            h = slf.ReadSmarterLogEntry();
                            if (h != null)
                            {
                                string s;
                                // Check exclusions
                                if (!query.details.ExcludeHostHeader(qs.Hosts.GetValue(h.HostID)) &&
                                    !query.details.ExcludeIP(h.ClientIPID) &&
                                    hsSessions.ContainsKey(h.SessionID) == true)
                                {
                                    s = qs.URIStems.GetValue(h.URIStemID);
                                    //Retrieve the referrer for this session, the first one wins
                                    if (!hsReferrers.ContainsKey(h.SessionID))
                                    {
                                        hsReferrers[h.SessionID] = qs.Referrers.GetValue(h.ReferrerID);
                                    }

                                    //Retrieve the URIStext for the first page of this session, the first one wins
                                    if (!hsPages.ContainsKey(h.SessionID) && Hit.IsPageView(s, query.details) == true)
                                    {
                                        // For sessions with a page view, the referrer stored is
                                        // the one of that page-view hit itself.
                                        hsPages[h.SessionID] = qs.Referrers.GetValue(h.ReferrerID);
                                    }
                                }
                            }
                        } while (h != null);

                        slf.Close();

                        //Turn our referrers into pages now
                        string temp;
                        object o;

                        foreach (DictionaryEntry lEntry in hsReferrers)
                        {
                            temp = lEntry.Value.ToString();
                            o = hsPages[lEntry.Key];
                            if (o != null)
                            {
                                temp = o.ToString();
                            }

                            //Remove trailing slash
                            if (temp.EndsWith("/") || temp.EndsWith("\\"))
                            {
                                if (temp.Length > 1)
                                {
                                    temp = temp.Substring(0, temp.Length - 1);
                                }
                            }
                            // Empty referrers are grouped under one fixed key string, so they
                            // share a single row.
                            if (temp.Length == 0)
                            {
                                temp = "21C077A7A4A14016825A775187E5D0D0";
                            }
                            //Dont count it more than once
                            item = (QueryReturnItem)metaData[temp];
                            if (item == null)
                            {
                                item = new QueryReturnItem();
                                metaData[temp] = item;
                            }
                            item.PageViews++;
                        }
                    }
                }
            }
            dataReturn = new DataTable("results");
            // Visits here counts sessions, since each hsReferrers entry adds one.
            dataReturn.Columns.Add("Referrer", typeof(string));
            dataReturn.Columns.Add("Visits", typeof(long));

            foreach (string lKey in metaData.Keys)
            {
                item = (QueryReturnItem)metaData[lKey];
                drow = dataReturn.NewRow();
                drow[0] = lKey;
                drow[1] = item.PageViews;
                dataReturn.Rows.Add(drow);
            }

            //Sort return items & finalize summaries
            var Summaries = new CommonQueryFunctions();
            dataReturn = CommonQueryFunctions.SortAndLimitDataTable(dataReturn, Summaries, query);
            ret.TableData = dataReturn;
            ret.FooterData = Summaries.FinalizeAndRetrieveTable();
        }

        /// <summary>
        /// Counts referrers hit by hit rather than by session: each hit on the target page that
        /// passes the exclusions adds one to its referrer, after trimming a trailing slash. Unlike
        /// fTopReferrersByPage, it reads no session records, and it reports progress through
        /// query.TaskStatus as each day finishes.
        /// </summary>
        public static void fTopDirectReferrersByPage(StatsQuery query, ref QueryDataReturn ret)
        {
            LookupSupport qs;
            DateTime dt;
            Hashtable metaData = new Hashtable();
            QueryReturnItem item;
            DataTable dataReturn;
            DataRow drow;
            string pageQuery = "";

            qs = new LookupSupport(query.details);
            new SessionFileReader();

            // Get URIStem or wildcard
            pageQuery = (string)query.qi.paramValues[4];
            if ((pageQuery.StartsWith("'") && pageQuery.EndsWith("'"))) //Its a quoted string, remove the surrounding quotes
            {
                pageQuery = pageQuery.Substring(1, pageQuery.Length - 2);
            }
            SmarterLogFile slf = new SmarterLogFile(query.details, qs, query.details.FullSmarterLogPath);


            // Loop through all date in range
            for (dt = query.dateStart; dt <= query.dateEnd; )
            {
                qs.Day = dt;
                // The action text is set before the day's file is read, so it names the day being
                // worked on.
                query.TaskStatus.CurrentAction = "Analyzing " + dt.ToShortDateString();

                // A day where the page is unknown still advances dt and updates progress.
                int pageID = qs.URIStems.GetIndexNoAdd(pageQuery);
                if (pageID != -1)
                {
                    try
                    {
                        slf.Open(dt, FileAccess.Read);
                        Hit h;
                        do
                        {
                            h = slf.ReadSmarterLogEntry();
                            if (h != null)
                            {
                                // Check exclusions
                                if (!query.details.ExcludeHostHeader(qs.Hosts.GetValue(h.HostID)) &&
                                    !query.details.ExcludeIP(h.ClientIPID) &&
                                    h.URIStemID == pageID)
                                {
                                    //Remove trailing slash
                                    string s = qs.Referrers.GetValue(h.ReferrerID);
                                    // Same trim as in fTopReferrersByPage: one trailing '/' or '\'
                                    // goes, but a lone "/" stays.
                                    if (s.EndsWith("/") || s.EndsWith("\\"))
                                    {
                                        if (s.Length > 1)
                                        {
                                            s = s.Substring(0, s.Length - 1);
                                        }
                                    }
                                    //Catch empties and set to direct
                                    if (s == null || s == "")
                                    {
                                        // Empty referrers share one fixed key with the other
                                        // referrer queries, so they form one row.
                                        s = "21C077A7A4A14016825A775187E5D0D0";
                                    }
                                    item = (QueryReturnItem)metaData[s];
                                    if (item == null)
                                    {
                                        item = new QueryReturnItem();
                                        metaData[s] = item;
                                    }
                                    item.PageViews++;
                                }
                            }
                        } while (h != null);

                        slf.Close();
                    }
                    catch
                    {
                        //Ignore errors
                    }
                }

                // Progress is the share of days done. Example: the 1st to the 3rd at midnight
                // gives a divisor of 3; after the first day (1 * 100) / 3 = 33, and after the last
                // day 300 / 3 = 100.
                dt = dt.AddDays(1);
                query.TaskStatus.PercentComplete = (int)((dt.Subtract(query.dateStart).TotalDays * 100) / (query.dateEnd.Subtract(query.dateStart).TotalDays + 1));
            }
            dataReturn = new DataTable("results");
            dataReturn.Columns.Add("Referrer", typeof(string));
            dataReturn.Columns.Add("Visits", typeof(long));

            foreach (string lKey in metaData.Keys)
            {
                item = (QueryReturnItem)metaData[lKey];
                drow = dataReturn.NewRow();
                drow[0] = lKey;
                drow[1] = item.PageViews;
                dataReturn.Rows.Add(drow);
            }

            //Sort return items & finalize summaries
            var Summaries = new CommonQueryFunctions();
            dataReturn = CommonQueryFunctions.SortAndLimitDataTable(dataReturn, Summaries, query);
            ret.TableData = dataReturn;
            ret.FooterData = Summaries.FinalizeAndRetrieveTable();
        }
        #endregion

        #region DAILY_ACTIVITY
        /// <summary>
        /// Builds a daily series for one file from the per-day URI stats records. Matching is
        /// case-insensitive because both sides are lowercased. Every day in the range gets exactly
        /// one row, with zeros when the file was not found. Unlike the other queries, this one sums
        /// its footer straight from the rows and does not sort or limit them.
        /// </summary>
        public static void fDailyActivityForFile(StatsQuery query, ref QueryDataReturn ret)
        {
            string pageQuery = (string)query.qi.paramValues[4];
            if ((pageQuery.StartsWith("'") && pageQuery.EndsWith("'"))) //Its a quoted string, remove the surrounding quotes
            {
                pageQuery = pageQuery.Substring(1, pageQuery.Length - 2);
            }
            // Lowercased once here so each record needs only its own value lowercased.
            pageQuery = pageQuery.ToLower();

            // One URIStatsItem is reused: it is cleared and reopened for each day, and the finally
            // block closes it.
            URIStatsItem rsi = new URIStatsItem(query.details);
            DateTime dt;
            DataTable dataReturn = new DataTable("results");
            dataReturn.Columns.Add("Day", typeof(long));
            dataReturn.Columns.Add("Hits", typeof(long));
            dataReturn.Columns.Add("Views", typeof(long));
            dataReturn.Columns.Add("Visits", typeof(long));
            dataReturn.Columns.Add("Bandwidth", typeof(double));
            DataRow drow;
            long hits;
            long views;
            long visits;
            double bandwidth;
            bool found;

            for (dt = query.dateStart; dt <= query.dateEnd; dt = dt.AddDays(1))
            {
                hits = 0;
                views = 0;
                visits = 0;
                bandwidth = 0;
                found = false;
                try
                {
                    rsi.Clear();
                    rsi.OpenForReading(dt);
                    //Read them all in, remember each day should only have one file
                    TextStatsItemRecord sir;
                    // Reading runs until ReadOne returns null. Every record whose value matches is
                    // added in, so several matching records on one day are summed.
                    while ((sir = (TextStatsItemRecord)rsi.ReadOne()) != null)
                    {
                        if (pageQuery == sir.Value.ToLower())
                        {
                            hits = hits + sir.Hits;
                            visits = visits + sir.Sessions;
                            bandwidth = bandwidth + sir.Bandwidth;
                            views = views + sir.PageViews;
                            found = true;
                        }
                    }
                }
                catch (Exception ex)
                {
                    // The exception is swallowed. Values added before it still form the day's row,
                    // with found as it stood.
                    string lError = ex.Message;
                }
                finally
                {
                    // Runs even after a failure, so each day's open is matched by a close.
                    rsi.CloseForReading();
                }

                if (!found)
                {
                    drow = dataReturn.NewRow();
                    // The time of day is dropped. A DateTime built this way has Kind Unspecified,
                    // which ToFileTimeUtc treats as UTC, so Day holds the 100-ns ticks since
                    // 1601-01-01 of that midnight.
                    drow[0] = (new DateTime(dt.Year, dt.Month, dt.Day)).ToFileTimeUtc();
                    drow[1] = 0;
                    drow[2] = 0;
                    drow[3] = 0;
                    drow[4] = 0;
                    dataReturn.Rows.Add(drow);
                }
                else
                {
                    drow = dataReturn.NewRow();
                    drow[0] = (new DateTime(dt.Year, dt.Month, dt.Day)).ToFileTimeUtc();
                    drow[1] = hits;
                    drow[2] = views;
                    drow[3] = visits;
                    // Bandwidth is converted to kilobytes only on found days; not-found days store
                    // 0.
                    drow[4] = MathFunctions.BytesToKBytes(bandwidth);
                    dataReturn.Rows.Add(drow);
                }
            }
            ret.TableData = dataReturn;
            var Summaries = new CommonQueryFunctions();
            // Column order is Day, Hits, Views, Visits, Bandwidth, but AddDataToSummaries takes
            // visits, views, hits, then bandwidth, so the indexes 3, 2, 1, 4 are deliberately out
            // of order.
            foreach (DataRow r in dataReturn.Rows)
            {
                Summaries.AddDataToSummaries((long)r[3], (long)r[2], (long)r[1], (double)r[4], 0);
            }
            ret.FooterData = Summaries.FinalizeAndRetrieveTable();
        }

        #endregion

        #region GEOGRAPHICS_BY_FILE
        /// <summary>
        /// One location bucket for fGeographicsByFile, holding the display codes and the running
        /// hit count.
        /// </summary>
        protected class GeographicsByFileItem
        {
            public long hits = 0;
            public string regionCode = "";
            public string countryCode = "";
            public string city = "";


            public GeographicsByFileItem()
            {
            }

            public GeographicsByFileItem(string countryCode, string regionCode, string city, long hits)
            {
                this.countryCode = countryCode;
                this.regionCode = regionCode;
                this.city = city;
                this.hits = hits;
            }

            /// <summary>
            /// Builds the key from this instance's own fields with the same rules as the static
            /// overload, so the two always agree.
            /// </summary>
            public string GetHashKey()
            {
                return GetHashKey(countryCode, regionCode, city);
            }

            public static string GetHashKey(string countryCode, string regionCode, string city)
            {
                // Each part is lowercased and joined with '|', so codes differing only in case
                // share one bucket. Example: ("--", "N/A", "N/A") gives "--|n/a|n/a".
                return string.Format("{0}|{1}|{2}", countryCode.ToLowerInvariant(), regionCode.ToLower(), city.ToLowerInvariant());
            }
        }

        /// <summary>
        /// Geolocates the visitors of one page. For each session whose path contains the page, the
        /// number of times the page appears is added to a bucket keyed by the client IP's country,
        /// region and city. Lookups use a GeoIP city database file in the executing assembly's
        /// directory. Unknown parts fall back to "--" or "N/A", and those defaults are also grouped
        /// into buckets.
        /// </summary>
        public static void fGeographicsByFile(StatsQuery query, ref QueryDataReturn ret)
        {
            DateTime dt;
            var metaData = new Dictionary<string, GeographicsByFileItem>();
            var qs = new LookupSupport(query.details);
            var sr = new SessionFileReader();

            // Get URIStem or wildcard
            string pageQuery = (string)query.qi.paramValues[4];
            if ((pageQuery.StartsWith("'") && pageQuery.EndsWith("'"))) //Its a quoted string, remove the surrounding quotes
            {
                pageQuery = pageQuery.Substring(1, pageQuery.Length - 2);
            }

            // The database file must sit beside the running assembly; it is closed after the rows
            // are built, on normal completion.
            var geoLookup = new LookupService((Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "GeoIPCity.dat")), LookupService.GEOIP_STANDARD);

            // prevTimestamp holds only the start time of the last counted session and carries over
            // between days, so only counted sessions in a row with the same SessionBegin are
            // merged.
            DateTime prevTimestamp = DateTime.MinValue;
            for (dt = query.dateStart; dt <= query.dateEnd; dt = dt.AddDays(1))
            {
                qs.Day = dt;
                int pageID = qs.URIStems.GetIndexNoAdd(pageQuery);

                if (pageID != -1)
                {
                    try
                    {
                        sr.Load(dt, query.details);
                    }
                    catch (Exception ex)
                    {
                        Log.Trace(ex);
                    }

                    foreach (SessionItemRecord sess in sr.AllSessionValues)
                    {
                        // Check exclusions
                        if (!query.details.ExcludeHostHeader(qs.Hosts.GetValue(sess.HostID)) &&
                            !query.details.ExcludeIP(sess.ClientIPID))
                        {
                            //Find how many matches are in the path
                            int hitCount = 0;
                            foreach (int id in sess.URIStemPath)
                            {
                                if (id == pageID)
                                {
                                    hitCount++;
                                }
                            }
                            // Both parts must pass: at least one occurrence of the page and a
                            // start time different from the last counted session.
                            if (hitCount != 0 && prevTimestamp != sess.SessionBegin)
                            {
                                //There is a trick in the session log where we log the timestamp from the request
                                //If the first page in a session bumps to midnight, then it has no path.
                                //However, another page can be across the day, and it will have a timestamp -1 micro second
                                //So we only want to count matches once per timestamp, to remove duplicate blanks
                                prevTimestamp = sess.SessionBegin;

                                string countryCode = "--";
                                string regionCode = "N/A";
                                string city = "N/A";

                                Location loc = null;
                                try
                                {
                                    // ClientIPID goes straight into the IPAddress constructor. Any
                                    // exception from that or from the lookup is ignored and leaves
                                    // the defaults.
                                    loc = geoLookup.getLocation(new IPAddress(sess.ClientIPID));
                                    if (loc != null)
                                    {
                                        countryCode = loc.countryCode.HasValue() ? loc.countryCode : "--";
                                        regionCode = loc.region.HasValue() ? loc.region : "N/A";
                                        city = loc.city.HasValue() ? loc.city : "N/A";
                                    }
                                }
                                catch { }

                                string uniqueKey = GeographicsByFileItem.GetHashKey(countryCode, regionCode, city);

                                GeographicsByFileItem item;
                                if (metaData.TryGetValue(uniqueKey, out item))
                                {
                                    // hitCount is added, not 1, so a session that shows the page
                                    // three times adds 3 to its bucket.
                                    item.hits += hitCount;
                                }
                                else
                                {
                                    metaData[uniqueKey] = new GeographicsByFileItem(countryCode, regionCode, city, hitCount);
                                }
                            }
                        }
                    }
                }
            }

            //Build final return table data
            var dataReturn = new DataTable("results");
            // Columns with no type are string columns.
            dataReturn.Columns.Add("RegionCode");
            dataReturn.Columns.Add("CountryCode");
            dataReturn.Columns.Add("Region");
            dataReturn.Columns.Add("Country");
            dataReturn.Columns.Add("City");
            dataReturn.Columns.Add("Hits", typeof(long));

            foreach (var item in metaData.Values)
            {
                // The region is first looked up by "country|region". If that gives "N/A", it is
                // looked up again by "country|" alone. Example: country "--" and region "N/A" try
                // "--|N/A" first and then "--|". RegionCode stores whichever key was used last.
                string uniqueKeyWithRegion = string.Format("{0}|{1}", item.countryCode, item.regionCode);
                var regionDesc = RegionCode.Lookup(uniqueKeyWithRegion);
                if (regionDesc == "N/A")
                {
                    uniqueKeyWithRegion = string.Format("{0}|", item.countryCode);
                    regionDesc = RegionCode.Lookup(uniqueKeyWithRegion);
                }

                var drow = dataReturn.NewRow();
                drow[0] = uniqueKeyWithRegion;
                drow[1] = item.countryCode;
                drow[2] = regionDesc;
                // The country name comes from the uppercase-preserving code kept in the item, not
                // from the lowercased key.
                drow[3] = CountryCode.Lookup(item.countryCode);
                drow[4] = item.city;
                drow[5] = item.hits;
                dataReturn.Rows.Add(drow);
            }

            geoLookup.close();

            //Sort return items & finalize summaries
            var summaries = new CommonQueryFunctions();
            ret.TableData = CommonQueryFunctions.SortAndLimitDataTable(dataReturn, summaries, query);
            ret.FooterData = summaries.FinalizeAndRetrieveTable();
        }
        #endregion

        #region TOP_PATHS_BY_VISITORS_TO_PAGE
        /// <summary>
        /// Counts the full navigation paths of sessions that include the target page. Each
        /// qualifying session adds one to the count for its PathString text, with consecutive
        /// counted sessions that share a start time merged as in fGeographicsByFile.
        /// </summary>
        public static void fTopPathsByVisitorsToPage(StatsQuery query, ref QueryDataReturn ret)
        {
            DateTime dt;
            var queries = new Dictionary<string, QueryReturnItem>();
            var qs = new LookupSupport(query.details);
            var sr = new SessionFileReader();

            // Get URIStem or wildcard
            string pageQuery = (string)query.qi.paramValues[4];
            if ((pageQuery.StartsWith("'") && pageQuery.EndsWith("'"))) //Its a quoted string, remove the surrounding quotes
            {
                pageQuery = pageQuery.Substring(1, pageQuery.Length - 2);
            }

            // Carries over between days, as in fGeographicsByFile, and compares only against the
            // last counted session.
            DateTime prevTimestamp = DateTime.MinValue;
            for (dt = query.dateStart; dt <= query.dateEnd; dt = dt.AddDays(1))
            {
                qs.Day = dt;

                int pageID = qs.URIStems.GetIndexNoAdd(pageQuery);

                if (pageID != -1)
                {
                    try
                    {
                        sr.Load(dt, query.details);
                    }
                    catch (Exception ex)
                    {
                        Log.Trace(ex);
                    }

                    foreach (SessionItemRecord sess in sr.AllSessionValues)
                    {
                        // Check exclusions
                        if (!query.details.ExcludeHostHeader(qs.Hosts.GetValue(sess.HostID)) &&
                            !query.details.ExcludeIP(sess.ClientIPID))
                        {
                            //Get the session path and tally it as a single visit, if it includes the page target
                            bool hasPage = false;
                            foreach (int id in sess.URIStemPath)
                            {
                                if (id == pageID)
                                {
                                    hasPage = true;
                                    break;
                                }
                            }

                            if (hasPage && prevTimestamp != sess.SessionBegin)
                            {
                                //There is a trick in the session log where we log the timestamp from the request
                                //If the first page in a session bumps to Midnight, then it has no path.
                                //However, another page can be across the day, and it will have a timestamp -1 micro second
                                //So we only want to count matches once per timestamp, to remove duplicate blanks
                                prevTimestamp = sess.SessionBegin;

                                // The whole path text is the key, so two sessions that differ only
                                // in their IDs on different days still merge when their text
                                // matches.
                                var path = sess.PathString(qs.URIStems, query.details);

                                QueryReturnItem item;
                                if (!queries.TryGetValue(path, out item))
                                {
                                    item = new QueryReturnItem();
                                    queries[path] = item;
                                }

                                ++item.PageViews;
                            }
                        }
                    }
                }
            }

            //Build final return table
            DataTable dataReturn = new DataTable("results");
            dataReturn.Columns.Add("Path", typeof(string));
            dataReturn.Columns.Add("Visits", typeof(long));

            foreach (var key in queries.Keys)
            {
                var item = queries[key];
                var drow = dataReturn.NewRow();
                drow[0] = key;
                drow[1] = item.PageViews;
                dataReturn.Rows.Add(drow);
            }

            //Sort return items & finalize summaries
            var summaries = new CommonQueryFunctions();
            ret.TableData = CommonQueryFunctions.SortAndLimitDataTable(dataReturn, summaries, query);
            ret.FooterData = summaries.FinalizeAndRetrieveTable();
        }
        #endregion

        #region TOP_PATHS_BY_IP
        /// <summary>
        /// Like fTopPathsByVisitorsToPage, but the target is a client IP: every session from that
        /// IP adds one to the count for its PathString text.
        /// </summary>
        public static void fTopPathsByIP(StatsQuery query, ref QueryDataReturn ret)
        {
            var qs = new LookupSupport(query.details);
            DateTime dt;
            var metaData = new Hashtable();
            QueryReturnItem item;
            string ipQuery = (string)query.qi.paramValues[4];
            if ((ipQuery.StartsWith("'") && ipQuery.EndsWith("'")))
            {
                //Its a quoted string, remove the surrounding quotes
                ipQuery = ipQuery.Substring(1, ipQuery.Length - 2);
            }
            var sr = new SessionFileReader();
            new SmarterLogFile(query.details, qs, query.details.FullSmarterLogPath);

            DateTime prevTimestamp = DateTime.MinValue;
            // Loop through all date in range
            for (dt = query.dateStart; dt <= query.dateEnd; dt = dt.AddDays(1))
            {
                qs.Day = dt;
                // This uses GetIndex rather than GetIndexNoAdd, and both 0 and -1 are treated as
                // not found, skipping the day without loading its session file.
                long ipID = qs.ClientIPs.GetIndex(ipQuery);
                if (ipID != 0 && ipID != -1)
                {
                    try
                    {
                        sr.Load(dt, query.details);
                    }
                    catch (Exception ex)
                    {
                        Log.Trace(ex);
                    }

                    foreach (SessionItemRecord sess in sr.AllSessionValues)
                    {
                        // Check exclusions
                        if (!query.details.ExcludeHostHeader(qs.Hosts.GetValue(sess.HostID)) &&
                            !query.details.ExcludeIP(sess.ClientIPID))
                        {
                            //Get the session path and tally it as a single visit, if it included the date target
                            if (sess.ClientIPID == ipID && prevTimestamp != sess.SessionBegin)
                            {
                                //There is a trick in the session log where we log the timestamp from the request
                                //If the first page in a session bumps to Midnight, then it has no path.
                                //However, another page can be across the day, and it will have a timestamp -1 micro second
                                //So we only want to count matches once per timestamp, to remove duplicate blanks
                                prevTimestamp = sess.SessionBegin;
                                string path = sess.PathString(qs.URIStems, query.details);
                                item = (QueryReturnItem)metaData[path];
                                if (item == null)
                                {
                                    item = new QueryReturnItem();
                                    metaData[path] = item;
                                }
                                item.PageViews++;
                            }
                        }
                    }
                }
            }

            DataTable dataReturn = new DataTable("results");
            dataReturn.Columns.Add("Path", typeof(string));
            dataReturn.Columns.Add("Visits", typeof(long));

            foreach (string lKey in metaData.Keys)
            {
                item = (QueryReturnItem)metaData[lKey];
                DataRow drow = dataReturn.NewRow();
                drow[0] = lKey;
                drow[1] = item.PageViews;
                dataReturn.Rows.Add(drow);
            }

            //Sort return items & finalize summaries
            var Summaries = new CommonQueryFunctions();
            dataReturn = CommonQueryFunctions.SortAndLimitDataTable(dataReturn, Summaries, query);
            ret.TableData = dataReturn;
            ret.FooterData = Summaries.FinalizeAndRetrieveTable();
        }
        #endregion

        #region TOP_FILES_BY_IP
        /// <summary>
        /// Counts the files requested by one client IP. Every path entry of the IP's sessions that
        /// ExcludeFile does not reject counts once, so repeat requests add again. Consecutive
        /// counted sessions with the same start time are merged as elsewhere.
        /// </summary>
        public static void fTopFilesByIP(StatsQuery query, ref QueryDataReturn ret)
        {
            var qs = new LookupSupport(query.details);
            DateTime dt;
            var metaData = new Hashtable();
            QueryDataItem2 item;
            string ipQuery = (string)query.qi.paramValues[4];
            if ((ipQuery.StartsWith("'") && ipQuery.EndsWith("'")))
            {
                //Its a quoted string, remove the surrounding quotes
                ipQuery = ipQuery.Substring(1, ipQuery.Length - 2);
            }
            var sr = new SessionFileReader();
            new SmarterLogFile(query.details, qs, query.details.FullSmarterLogPath);

            DateTime prevTimestamp = DateTime.MinValue;
            // Loop through all date in range
            for (dt = query.dateStart; dt <= query.dateEnd; dt = dt.AddDays(1))
            {
                qs.Day = dt;
                // As in fTopPathsByIP, 0 and -1 both mean the IP is unknown for that day.
                long ipID = qs.ClientIPs.GetIndex(ipQuery);
                if (ipID != 0 && ipID != -1)
                {
                    try
                    {
                        sr.Load(dt, query.details);
                    }
                    catch (Exception ex)
                    {
                        Log.Trace(ex);
                    }

                    foreach (SessionItemRecord sess in sr.AllSessionValues)
                    {
                        // Check exclusions
                        if (!query.details.ExcludeHostHeader(qs.Hosts.GetValue(sess.HostID)) &&
                            !query.details.ExcludeIP(sess.ClientIPID))
                        {
                            //Find how many matches are in the path
                            if (sess.ClientIPID == ipID && prevTimestamp != sess.SessionBegin)
                            {
                                //There is a trick in the session log where we log the timestamp from the request
                                //If the first page in a session bumps to Midnight, then it has no path.
                                //However, another page can be across the day, and it will have a timestamp -1 micro second
                                //So we only want to count matches once per timestamp, to remove duplicate blanks
                                prevTimestamp = sess.SessionBegin;

                                foreach (int id in sess.URIStemPath)
                                {
                                    string temp = qs.URIStems.GetValue(id);
                                    // ExcludeFile gets the raw stem text, before default-document
                                    // trimming.
                                    if (!query.details.ExcludeFile(temp))
                                    {
                                        // The key is the trimmed text, so stems that trim to the
                                        // same text share one row.
                                        temp = Hit.TrimDefaultDocuments(temp, query.details);
                                        item = (QueryDataItem2)metaData[temp];
                                        if (item == null)
                                        {
                                            item = new QueryDataItem2();
                                            metaData[temp] = item;
                                        }
                                        item.Counter1++;
                                    }
                                }
                            }
                        }
                    }
                }
            }
            DataTable dataReturn = new DataTable("results");
            dataReturn.Columns.Add("URIStemText", typeof(string));
            dataReturn.Columns.Add("Hits", typeof(long));

            foreach (string lKey in metaData.Keys)
            {
                item = (QueryDataItem2)metaData[lKey];
                DataRow drow = dataReturn.NewRow();
                drow[0] = lKey;
                drow[1] = item.Counter1;
                dataReturn.Rows.Add(drow);
            }

            //Sort return items & finalize summaries
            var Summaries = new CommonQueryFunctions();
            dataReturn = CommonQueryFunctions.SortAndLimitDataTable(dataReturn, Summaries, query);
            ret.TableData = dataReturn;
            ret.FooterData = Summaries.FinalizeAndRetrieveTable();
        }
        #endregion

        #region TOP_IPS_BY_FILE
        /// <summary>
        /// Lists the client IPs that visited one page, counting the sessions that contain it. The
        /// break after the first match makes each session count once, however often the page
        /// appears.
        /// </summary>
        public static void fTopIPsByFile(StatsQuery query, ref QueryDataReturn ret)
        {
            LookupSupport qs;
            DateTime dt;
            Hashtable metaData = new Hashtable();
            QueryDataItem2 item;
            DataTable dataReturn;
            DataRow drow;
            string pageQuery = "";

            qs = new LookupSupport(query.details);
            var sr = new SessionFileReader();

            // Get URIStem or wildcard
            pageQuery = (string)query.qi.paramValues[4];
            if ((pageQuery.StartsWith("'") && pageQuery.EndsWith("'"))) //Its a quoted string, remove the surrounding quotes
            {
                pageQuery = pageQuery.Substring(1, pageQuery.Length - 2);
            }
            new SmarterLogFile(query.details, qs, query.details.FullSmarterLogPath);

            for (dt = query.dateStart; dt <= query.dateEnd; dt = dt.AddDays(1))
            {
                qs.Day = dt;
                int pageID = qs.URIStems.GetIndexNoAdd(pageQuery);

                if (pageID != -1)
                {
                    try
                    {
                        sr.Load(dt, query.details);
                    }
                    catch (Exception ex)
                    {
                        Log.Trace(ex);
                    }

                    foreach (SessionItemRecord sess in sr.AllSessionValues)
                    {
                        // Check exclusions
                        if (!query.details.ExcludeHostHeader(qs.Hosts.GetValue(sess.HostID)) &&
                            !query.details.ExcludeIP(sess.ClientIPID))
                        {
                            //Find how many matches are in the path
                            foreach (int id in sess.URIStemPath)
                            {
                                if (id == pageID)
                                {
                                    // The key is the IP text, not the ID, so one address seen on
                                    // several days merges into one row.
                                    string temp = qs.ClientIPs.GetValue(sess.ClientIPID);
                                    item = (QueryDataItem2)metaData[temp];
                                    if (item == null)
                                    {
                                        item = new QueryDataItem2();
                                        metaData[temp] = item;
                                    }
                                    item.Counter1++;
                                    break;
                                }
                            }
                        }
                    }
                }
            }
            dataReturn = new DataTable("results");
            dataReturn.Columns.Add("IP", typeof(string));
            dataReturn.Columns.Add("Hits", typeof(long));

            foreach (string lKey in metaData.Keys)
            {
                item = (QueryDataItem2)metaData[lKey];
                drow = dataReturn.NewRow();
                drow[0] = lKey;
                drow[1] = item.Counter1;
                dataReturn.Rows.Add(drow);
            }

            //Sort return items & finalize summaries
            var Summaries = new CommonQueryFunctions();
            dataReturn = CommonQueryFunctions.SortAndLimitDataTable(dataReturn, Summaries, query);
            ret.TableData = dataReturn;
            ret.FooterData = Summaries.FinalizeAndRetrieveTable();
        }
        #endregion

        #region TOP_REFERRERS_FOR_404PAGES
        /// <summary>
        /// Counts referrers of hits on the target page that returned status 404, one count per hit.
        /// Unlike fTopDirectReferrersByPage, no trailing slash is trimmed, so "x/" and "x" stay
        /// separate rows.
        /// </summary>
        public static void fTopReferrersFor404Pages(StatsQuery query, ref QueryDataReturn ret)
        {
            LookupSupport qs;
            DateTime dt;
            Hashtable metaData = new Hashtable();
            QueryReturnItem item;
            DataTable dataReturn;
            DataRow drow;
            string pageQuery = "";

            qs = new LookupSupport(query.details);
            new SessionFileReader();

            // Get URIStem or wildcard
            pageQuery = (string)query.qi.paramValues[4];
            if ((pageQuery.StartsWith("'") && pageQuery.EndsWith("'"))) //Its a quoted string, remove the surrounding quotes
            {
                pageQuery = pageQuery.Substring(1, pageQuery.Length - 2);
            }
            SmarterLogFile slf = new SmarterLogFile(query.details, qs, query.details.FullSmarterLogPath);

            for (dt = query.dateStart; dt <= query.dateEnd; dt = dt.AddDays(1))
            {
                qs.Day = dt;
                int pageID = qs.URIStems.GetIndexNoAdd(pageQuery);

                if (pageID != -1)
                {
                    try
                    {
                        // An exception anywhere in the day's scan is ignored. Counts added before
                        // it remain.
                        slf.Open(dt, FileAccess.Read);
                        Hit h;
                        do
                        {
                            h = slf.ReadSmarterLogEntry();
                            if (h != null)
                            {
                                // Check exclusions
                                if (!query.details.ExcludeHostHeader(qs.Hosts.GetValue(h.HostID)) &&
                                    !query.details.ExcludeIP(h.ClientIPID) &&
                                    (h.URIStemID == pageID && h.ProtocolStatus == 404))
                                {
                                    string s = qs.Referrers.GetValue(h.ReferrerID);
                                    //Catch empties and set to direct
                                    if (s == null || s == "")
                                    {
                                        // Shares its fixed key for empty referrers with the other
                                        // referrer queries.
                                        s = "21C077A7A4A14016825A775187E5D0D0";
                                    }
                                    item = (QueryReturnItem)metaData[s];
                                    if (item == null)
                                    {
                                        item = new QueryReturnItem();
                                        metaData[s] = item;
                                    }
                                    item.PageViews++;
                                }
                            }
                        } while (h != null);
                        slf.Close();
                    }
                    catch
                    {
                        //Ignore errors
                    }
                }
            }
            dataReturn = new DataTable("results");
            dataReturn.Columns.Add("Referrer", typeof(string));
            dataReturn.Columns.Add("Visits", typeof(long));

            foreach (string lKey in metaData.Keys)
            {
                item = (QueryReturnItem)metaData[lKey];
                drow = dataReturn.NewRow();
                drow[0] = lKey;
                drow[1] = item.PageViews;
                dataReturn.Rows.Add(drow);
            }

            //Sort return items & finalize summaries
            var Summaries = new CommonQueryFunctions();
            dataReturn = CommonQueryFunctions.SortAndLimitDataTable(dataReturn, Summaries, query);
            ret.TableData = dataReturn;
            ret.FooterData = Summaries.FinalizeAndRetrieveTable();
        }

        #endregion

        #region exit pages
        /// <summary>
        /// The mirror of fTopEntryPagesByPage. For each session that contains the target page, the
        /// last path entry that Hit.IsPageView accepts is counted as its exit page. The loop does
        /// not break, so each later page view overwrites the earlier one; despite its name,
        /// lEntryPage ends up holding the exit page.
        /// </summary>
        public static void fTopExitPagesByPage(StatsQuery query, ref QueryDataReturn ret)
        {
            LookupSupport qs;
            DateTime dt;
            Hashtable hsPages = new Hashtable();
            QueryReturnItem item;
            DataTable dataReturn;
            DataRow drow;
            string pageQuery = "";

            qs = new LookupSupport(query.details);
            var sr = new SessionFileReader();

            // Get URIStem or wildcard
            pageQuery = (string)query.qi.paramValues[4];
            if ((pageQuery.StartsWith("'") && pageQuery.EndsWith("'"))) //Its a quoted string, remove the surrounding quotes
            {
                pageQuery = pageQuery.Substring(1, pageQuery.Length - 2);
            }

            for (dt = query.dateStart; dt <= query.dateEnd; dt = dt.AddDays(1))
            {
                qs.Day = dt;
                int pageID = qs.URIStems.GetIndexNoAdd(pageQuery);

                if (pageID != -1)
                {
                    try
                    {
                        sr.Load(dt, query.details);
                    }
                    catch (Exception ex)
                    {
                        Log.Trace(ex);
                    }

                    foreach (SessionItemRecord sess in sr.AllSessionValues)
                    {
                        // Check exclusions
                        if (!query.details.ExcludeHostHeader(qs.Hosts.GetValue(sess.HostID)) &&
                            !query.details.ExcludeIP(sess.ClientIPID))
                        {
                            //Find the matching page & only tally Exit pages
                            bool hasPage = false;
                            foreach (int id in sess.URIStemPath)
                            {
                                if (id == pageID)
                                {
                                    hasPage = true;
                                    break;
                                }
                            }
                            if (hasPage)
                            {
                                //By not using PathString, we don't have to do a DB lookup for the path, no need since we just need the last viewable page
                                string lEntryPage = "";
                                // Scans the whole path so the last accepted entry wins. Example:
                                // in [home.aspx, target.aspx, logo.gif], if logo.gif is rejected,
                                // target.aspx is the exit page.
                                foreach (int id in sess.URIStemPath)
                                {
                                    string lTemp = qs.URIStems.GetValue(id);
                                    if (Hit.IsPageView(lTemp, query.details) == true)
                                    {
                                        lEntryPage = lTemp;
                                    }
                                }
                                if (lEntryPage != "") //Dont count blanks
                                {
                                    item = (QueryReturnItem)hsPages[lEntryPage];
                                    if (item == null)
                                    {
                                        item = new QueryReturnItem();
                                        hsPages[lEntryPage] = item;
                                    }
                                    item.PageViews++;
                                }
                            }
                        }
                    }
                }
            }
            dataReturn = new DataTable("results");
            dataReturn.Columns.Add("URIStemText", typeof(string));
            dataReturn.Columns.Add("Visits", typeof(long));

            foreach (string lKey in hsPages.Keys)
            {
                item = (QueryReturnItem)hsPages[lKey];
                drow = dataReturn.NewRow();
                drow[0] = lKey;
                drow[1] = item.PageViews;
                dataReturn.Rows.Add(drow);
            }

            //Sort return items & finalize summaries
            var Summaries = new CommonQueryFunctions();
            dataReturn = CommonQueryFunctions.SortAndLimitDataTable(dataReturn, Summaries, query);
            ret.TableData = dataReturn;
            ret.FooterData = Summaries.FinalizeAndRetrieveTable();
        }

        #endregion

        #region ReturnVisits
        /// <summary>
        /// Retrieves a list of the IPs that had more than one session before the target page hit
        /// and the prior page url.
        /// </summary>
        public static void fReturnVisitsBeforeHitByIP(StatsQuery query, ref QueryDataReturn ret)
        {
            // For each client IP, counts its sessions in time order until one of them contains the
            // target page. That IP is then reported with the ordinal of that session and the first
            // page view of its first session. IPs that never reach the page are not reported.
            LookupSupport qs;
            DateTime dt;
            // Client IP ID mapped to the number of its sessions seen so far, stored as boxed int;
            // entries move out when the IP reaches the page.
            Hashtable ips = new Hashtable();
            // Client IP ID mapped to the ordinal of the session in which it first reached the page
            // (1 means its first session). After that the IP's later sessions are skipped.
            Hashtable badIps = new Hashtable(10000);
            // Client IP ID mapped to the first page-view text of that IP's first counted session.
            Hashtable pageSessions = new Hashtable(1000);
            DataTable dataReturn;
            DataRow drow;
            string pageQuery = "";

            qs = new LookupSupport(query.details);
            int lCount;
            object o;
            var sr = new SessionFileReader();

            // Get URIStem or wildcard
            pageQuery = (string)query.qi.paramValues[4];
            if ((pageQuery.StartsWith("'") && pageQuery.EndsWith("'"))) //Its a quoted string, remove the surrounding quotes
            {
                pageQuery = pageQuery.Substring(1, pageQuery.Length - 2);
            }
            new SmarterLogFile(query.details, qs, query.details.FullSmarterLogPath);

            for (dt = query.dateStart; dt <= query.dateEnd; dt = dt.AddDays(1))
            {
                //Get the "sessions" file for this day
                qs.Day = dt;
                //Get the URL ID for the page we are trying to check
                int pageID = qs.URIStems.GetIndexNoAdd(pageQuery);

                //Go through every session & see who did not hit the target page...first time we don't hit it, search their path for second & later visits
                try
                {
                    sr.Load(dt, query.details);
                }
                catch (Exception ex)
                {
                    Log.Trace(ex);
                }

                foreach (SessionItemRecord sess in sr.AllSessionValues)
                {
                    // Check exclusions
                    if (!query.details.ExcludeHostHeader(qs.Hosts.GetValue(sess.HostID)) &&
                        !query.details.ExcludeIP(sess.ClientIPID))
                    {
                        if (!badIps.ContainsKey(sess.ClientIPID))
                        {
                            o = ips[sess.ClientIPID];
                            if (o == null)
                            {
                                lCount = 1;
                            }
                            else
                            {
                                // Stored values are boxed ints, so the unboxing cast must stay
                                // (int).
                                lCount = (int)o + 1;
                            }
                            ips[sess.ClientIPID] = lCount;

                            //pageID can be -1 if the query was not found, in which case everything will be considered a 2nd visit until someone actually looks at the page
                            if (pageID != -1)
                            {
                                //Retrieve the first page that they viewed, 
                                //this will let us see where they entered and 
                                //what content they looked at before returning
                                bool first = true;
                                // One pass does two jobs. During the IP's first session it records
                                // the first page view, and on every session it stops at the target
                                // page. Because break also ends the capture, a first session that
                                // reaches the target before any page view leaves no entry page.
                                foreach (int id in sess.URIStemPath)
                                {
                                    if (lCount == 1)
                                    {
                                        if (first == true)
                                        {
                                            string lTemp = qs.URIStems.GetValue(id);
                                            if (Hit.IsPageView(lTemp, query.details) == true)
                                            {
                                                first = false;
                                                pageSessions[sess.ClientIPID] = lTemp;
                                            }
                                        }
                                    }
                                    if (id == pageID)
                                    {
                                        // The ordinal is frozen here. Example: day 1 session
                                        // [home.aspx, about.aspx] counts 1 and records home.aspx;
                                        // day 2 session [news.aspx, target.aspx] counts 2 and
                                        // stores 2, so the row is the IP, 2 and home.aspx.
                                        badIps[sess.ClientIPID] = lCount;
                                        ips.Remove(sess.ClientIPID);
                                        break;
                                    }
                                }
                            }
                        }
                    }
                }
            }
            dataReturn = new DataTable("results");
            dataReturn.Columns.Add("IP", typeof(string));
            dataReturn.Columns.Add("Visits", typeof(long));
            dataReturn.Columns.Add("URIStemText", typeof(string));

            // Rows come only from badIps, so IPs left in ips are never reported.
            foreach (long lKey in badIps.Keys)
            {
                drow = dataReturn.NewRow();
                drow[0] = qs.ClientIPs.GetValue(lKey);
                drow[1] = badIps[lKey];
                string lPage = (string)pageSessions[lKey];
                // An IP whose first session had no captured page view gets an empty URIStemText.
                if (lPage == null)
                {
                    lPage = "";
                }
                drow[2] = lPage;
                dataReturn.Rows.Add(drow);
            }

            //Sort return items & finalize summaries
            var Summaries = new CommonQueryFunctions();
            dataReturn = CommonQueryFunctions.SortAndLimitDataTable(dataReturn, Summaries, query);
            ret.TableData = dataReturn;
            ret.FooterData = Summaries.FinalizeAndRetrieveTable();
        }
        #endregion


        #region ACCESS_TIME_BY_FILE
        /// <summary>
        /// Per-IP holder that carries location text, a hit count and an accumulated duration, keyed
        /// by the IP ID itself.
        /// </summary>
        protected class AccessTimeByFileItem
        {
            public long ip = 0;
            public long hits = 0;
            public string regionCode = "";
            public string countryCode = "";
            public string city = "";
            public TimeSpan duration = new TimeSpan();

            public AccessTimeByFileItem()
            {
            }

            /// <summary>
            /// TimeSpan addition throws OverflowException if the total passes TimeSpan.MaxValue.
            /// </summary>
            public void AddDuration(TimeSpan timeToAdd)
            {
                duration = duration + timeToAdd;
            }

            public AccessTimeByFileItem(long ip, string countryCode, string regionCode, string city, long hits)
            {
                this.ip = ip;
                this.countryCode = countryCode;
                this.regionCode = regionCode;
                this.city = city;
                this.hits = hits;
            }

            /// <summary>
            /// The key is just the IP ID, so the instance and static overloads give the same key
            /// for one IP.
            /// </summary>
            public long GetHashKey()
            {
                return (ip);
            }

            public static long GetHashKey(long ip)
            {
                return ip;
            }
        }
        #endregion

    }
}
