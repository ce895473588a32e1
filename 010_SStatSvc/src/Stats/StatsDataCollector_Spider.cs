using System;
using System.Collections.Generic;
using System.Data;
using SStatSvc.Config;
using SStatSvc.LogFiles;
using SStatSvc.LogFiles.Smarter;
using SStatSvc.LogFiles.Smarter.Lookups;
using SStatSvc.SQL;
using SStatSvc.Utility;
using RalveLia.Config.Remoting.Interfaces; using RalveLia.Config.Remoting.POCO;
using System.Diagnostics;

namespace SStatSvc.Stats
{
    /// <summary>
    /// Takes in Smarter_LogReader_Format hit data and produces visit statistics.
    /// Statistics objects are all extensions of StatsItemBase.
    /// Inside each object, there are DailyTotalStatsBase objects that keep track of totals for each day.
    /// Inside each DailyTotal is an AdvancedStatsItem which keeps track of a specifc field like user agent string, utmsource, or criteria.
    /// For example, the ReferrerByDayStatsItem object has a DailyReferrerStatsItem for each day,
    /// and a AdvancedStatsItem_String (derivation of AdvancedStatsItem) object for each referrer string.
    /// How to use:
    ///     1) Create object
    ///     2) For each new log entry and associated hit, use the Process method
    ///     3) to find entry/query the object, use the ExecuteQuery method
    ///     4) Before the object is destroyed, eg at closing the server, use the Dispose method to clean up.
    ///     5) Use flush to save the data to disk.
    /// </summary>
    public class StatsDataCollector_Spider : IDisposable
    {
        private List<StatsItemBase> StatsItems = new List<StatsItemBase>();

        private DateTime _day = DateTime.MinValue;
        private DateTime Day
        {
            get { return _day; }
            set
            {
                if (value.Date != _day)
                {
                    if (_day != DateTime.MinValue)
                    {
                        SaveStatsData();
                        ClearStatsData();
                    }
                    _day = value.Date;
                    if (_day != DateTime.MinValue)
                    {
                        LoadStatsData();
                    }
                }
            }
        }

        private bool hasNewData = false;
        private SiteSettings details;

        /// <summary>
        /// Creates  a new instance of the DataCollector class
        /// </summary>
        /// <param name="detailsIn">Object containing site specific settings</param>
        public StatsDataCollector_Spider(SiteSettings detailsIn)
        {
            details = detailsIn;
            StatsItems.Add(new ActivityStatsItem_Spider(details));
            StatsItems.Add(new ProtocolStatusStatsItem_Spider(details));
            StatsItems.Add(new ProtocolStatusDetailStatsItem_Spider(details));
            StatsItems.Add(new ReferrerStatsItem_Spider(details, false));
            StatsItems.Add(new URIStatsItem_Spider(details));
            StatsItems.Add(new UserAgentStatsItem_Spider(details));
            StatsItems.Add(new ClientIPStatsItem_Spider(details));
            StatsItems.Add(new UsernameStatsItem_Spider(details));
            StatsItems.Add(new SessionVisitLengthStatsItem_Spider(details));
            StatsItems.Add(new SessionPageViewsStatsItem_Spider(details));
            StatsItems.Add(new EntryPagesStatsItem_Spider(details));
            StatsItems.Add(new EntryFilesStatsItem_Spider(details));
            StatsItems.Add(new ExitPagesStatsItem_Spider(details));
            StatsItems.Add(new PathsStatsItem_Spider(details));
            StatsItems.Add(new UriOptimizationStatsItem_Spider(details));
            StatsItems.Add(new Communication.StatsQuery());

            sessionVisitLengthStats = new SessionVisitLengthStatsItem_Spider(details);
            sessionPageViewStats = new SessionPageViewsStatsItem_Spider(details);
            entryPageStats = new EntryPagesStatsItem_Spider(details);
            entryFileStats = new EntryFilesStatsItem_Spider(details);
            exitPageStats = new ExitPagesStatsItem_Spider(details);
            pathStats = new PathsStatsItem_Spider(details);
        }

        public int GetSpiderId(SessionItemRecord session, LookupSupport lookupSupporter)
        {
            int spiderId = -1;
            try
            {
                string agent = lookupSupporter.UserAgents.GetValue(session.UserAgentID);
                string spiderName = "";
                Config.MasterUserAgentList.instance.IsSpider(agent, out spiderName);
                if (!String.IsNullOrEmpty(spiderName))
                {
                    spiderId = lookupSupporter.SpiderBots.GetIndex(spiderName);
                }
                else
                { spiderId = -1; }
            }
            catch
            {
                spiderId = -1;
            }
            return(spiderId);
        }

        private DateTime statDay = DateTime.MinValue;

        /// <summary>
        /// Processes an entire session, setting smarter session data nad updating all stats objects.
        /// Currently this is only used for 'features', or stats objects which require that a complete session
        /// has happened.
        /// </summary>
        /// <param name="sender">Object that sent the calling event argument</param>
        /// <param name="e">Event argument that has a session attached to it that needs to be processed.</param>
        public void OnSessionCompleted(object sender, SessionCompletedEventArgs e, LookupSupport lookupsupporter)
        {
            DateTime sessionBegin = details.StatTime(e.theSession.SessionBegin);
            DateTime sessionEnd = details.StatTime(e.theSession.SessionEnd);

            string host = "";
            try
            {
                host = lookupsupporter.Hosts.GetValue(e.theSession.HostID);
            }
            catch
            {
            }

            int spiderId = GetSpiderId(e.theSession, lookupsupporter);
            if (spiderId == -1) return;

            if (!details.ExcludeIP(e.theSession.ClientIPID) &&
                !details.ExcludeHostHeader(host) &&
                e.theSession.URIStemPath.Count > 0)
            {
                DateTime aday = sessionBegin.Date;
                if (!aday.Equals(statDay.Date))
                {
                    if (!sessionEnd.Date.Equals(statDay.Date))
                    {
                        ChangeStatDay(sessionBegin);
                    }
                }

                if (lookupURIStems == null)
                {
                    lookupURIStems = lookupsupporter.URIStems;
                }

                if (lookupSpiders == null)
                {
                    lookupSpiders = lookupsupporter.SpiderBots;
                }

                lookupURIStems.Day = e.theSession.SessionBegin;
                sessionVisitLengthStats.ProcessSession(e.theSession, details, lookupURIStems, spiderId);
                sessionPageViewStats.ProcessSession(e.theSession, details, lookupURIStems, spiderId);
                entryPageStats.ProcessSession(e.theSession, details, lookupURIStems, spiderId);
                entryFileStats.ProcessSession(e.theSession, details, lookupURIStems, spiderId);
                exitPageStats.ProcessSession(e.theSession, details, lookupURIStems, spiderId);
                pathStats.ProcessSession(e.theSession, details, lookupURIStems, spiderId);
            }
        }

        private SessionVisitLengthStatsItem_Spider sessionVisitLengthStats;
        private SessionPageViewsStatsItem_Spider sessionPageViewStats;
        private EntryPagesStatsItem_Spider entryPageStats;
        private EntryFilesStatsItem_Spider entryFileStats;
        private ExitPagesStatsItem_Spider exitPageStats;

        PathsStatsItem_Spider pathStats;

        private LookupFile_String lookupURIStems;
        private LookupFile_String lookupSpiders;

        public void ChangeStatDay(DateTime Day)
        {
            if (!Day.Date.Equals(statDay.Date))
            {
                if (statDay != DateTime.MinValue)
                {
                    sessionVisitLengthStats.Save(statDay, false);
                    sessionPageViewStats.Save(statDay, false);
                    entryPageStats.Save(statDay, false);
                    entryFileStats.Save(statDay, false);
                    exitPageStats.Save(statDay, false);
                    pathStats.Save(statDay, false);

                    sessionVisitLengthStats.Commit();
                    sessionPageViewStats.Commit();
                    entryPageStats.Commit();
                    entryFileStats.Commit();
                    exitPageStats.Commit();
                    pathStats.Commit();
                }

                statDay = Day;

                if (statDay != DateTime.MinValue)
                {
                    sessionVisitLengthStats.Load(statDay);
                    sessionPageViewStats.Load(statDay);
                    entryPageStats.Load(statDay);
                    entryFileStats.Load(statDay);
                    exitPageStats.Load(statDay);
                    pathStats.Load(statDay);
                }
            }
        }

        /// <summary>
        /// Calls the Save routine to save all the data.
        /// </summary>
        public void Dispose()
        {
            Day = DateTime.MinValue;
            ChangeStatDay(DateTime.MinValue);
        }

        /// <summary>
        /// Saves the data.  This is called from the service, to make sure files aren't locked
        /// when we update data.
        /// </summary>
        public void Flush()
        {
            SaveStatsData();
            ChangeStatDay(DateTime.MinValue);
        }

        private object queryLocker = new object();

        /// <summary>
        /// Executes a query.  This matches the table name in the query object to any internal
        /// StatsItem classes that support it.
        /// The results are then filtered, sorted and cut down to the top count.
        /// </summary>
        /// <param name="qi">Query object with information neccessary to execute the query</param>
        /// <param name="details">SiteSettings object that contians settings for x site</param>
        /// <param name="siteID">Site identifier used to reference a queried sites data</param>
        /// <param name="dateStart">Start date for data</param>
        /// <param name="dateEnd">End date for data</param>
        /// <param name="topCount">Number of results to keep; 0 keeps all</param>
        /// <param name="task">The query task that can be refernced to cancel a long running query</param>
        /// <returns>A clean, sorted, DataTable representing the data for anything from a grid to a graph value.</returns>
        public QueryDataReturn ExecuteQuery(SQLSelectQuery qi, SiteSettings details, string siteID, DateTime dateStart,
            DateTime dateEnd, int topCount, Communication.QueryTask task)
        {
            QueryDataReturn DT = new QueryDataReturn();

            qi.fromClause = qi.fromClause.Split('(')[0];

            foreach (StatsItemQuery d in StatsItems)
            {
                if (d.Supports(qi.fromClause))
                {
                    DT = d.ExecuteQuery(qi, details, dateStart, dateEnd, topCount, task);

                    if (d is Communication.StatsQuery && qi.fromClause.ToLower() != "fwelcomepage")
                    {
                        if (!((Communication.StatsQuery)d).AlreadySorted)
                        {
                            //Must filter here, as the files might not contain the correct information
                            DT.TableData = FilterResults(qi, DT.TableData, qi.whereClause, qi.orderByClause, topCount);
                        }
                    }
                    else
                    {
                        //Must filter here, as the files might not contain the correct information
                        DT.TableData = FilterResults(qi, DT.TableData, qi.whereClause, qi.orderByClause, topCount);
                    }
                }
            }

            return DT;
        }

        private DataTable FilterResults(SQLSelectQuery qi, DataTable dt, string whereClause, string orderByClause)
        {
            return FilterResults(qi, dt, whereClause, orderByClause, 0);
        }

        private DataTable FilterResults(SQLSelectQuery qi, DataTable dt, string whereClause, string orderByClause, int TopCount)
        {
            if (dt == null) return dt;
            DataTable newTable = new DataTable(dt.TableName);
            foreach (DataColumn c in dt.Columns)
                newTable.Columns.Add(c.ColumnName, c.DataType, c.Expression);

            DataRow[] rows;
            int currentCount = 0;

            if (qi.fromClause.ToLower() != "fwelcomepage")
                rows = dt.Select(whereClause, orderByClause);
            else
                rows = dt.Select("", orderByClause);

            foreach (DataRow r in rows)
            {
                if (TopCount == 0 || currentCount < TopCount)
                {
                    newTable.Rows.Add(r.ItemArray);
                    currentCount++;
                }
            }

            return newTable;
        }

        /// <summary>
        /// Call each time there is new visitor data.
        /// </summary>
        /// <param name="theHit">New Hit Record</param>
        /// <param name="theSession">Associated Session Record</param>
        public void Process(LogFiles.LogFileEntry entry, Hit theHit, SessionItemRecord theSession, SiteSettings details)
        {
            bool exclude = details.ExcludeIP(theHit.ClientIPID) ||
                details.ExcludeFile(entry.URIStem) ||
                details.ExcludeHostHeader(entry.Host);

            StatsEntryInfo se = new StatsEntryInfo();

            se.IsNewSession = theHit.SessionHitIndex == 0;

            if (theHit.ProtocolStatus < 400 && !exclude)
                se.IsPageView = Hit.IsPageView(entry.URIStem, details);
            else
                se.IsPageView = false;

            // on pageviews that don't have a specified referrer, pretend the entrance was from inside
            if (!exclude && se.IsPageView)
            {
                if (theSession.InitialReferrerIndex == -1)
                {
                    se.IsFirstPageOfSession = true;
                    theSession.InitialReferrerIndex = theHit.SessionHitIndex;
                }
                else if (theSession.InitialReferrerIndex == theHit.SessionHitIndex)
                {
                    se.IsFirstPageOfSession = true;
                }
            }


            Day = details.StatTime(entry.LogTime);

            foreach (StatsItemBase d in StatsItems)
            {
                if (!exclude)
                    d.Process(entry, se, theHit, theSession, details);
                else
                    if (d.GetType() == typeof(ActivityStatsItem))
                    {
                        DateTime statTime = details.StatTime(entry.LogTime);
                        ((ActivityStatsItem)d).record.HourlyRawBandwidth[statTime.Day - 1, statTime.Hour] += (entry.BytesReceived + entry.BytesSent);
                    }
            }

            hasNewData = true;
        }

        private void ClearStatsData()
        {
            foreach (StatsItemBase d in StatsItems)
                d.Clear();
            hasNewData = false;
        }

        private void LoadStatsData()
        {
            foreach (StatsItemBase d in StatsItems)
                d.Load(Day);
            hasNewData = false;
        }

        private void SaveStatsData()
        {
            if (hasNewData)
            {
                foreach (StatsItemBase d in StatsItems)
                    d.Save(Day, false);
                foreach (StatsItemBase d in StatsItems)
                    d.Commit();

                hasNewData = false;
            }
        }
    }
}
