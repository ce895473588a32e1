/*
 * Builds a table of sessions read from each day's session file in the range, one row per session
 * ID, ordered by session end with the latest first. A day whose file fails to load is traced and
 * skipped. Before each row is filled, the lookups are pointed at the day the session came from.
 * Each row then gets the client IP, the shown first and last hit times, hit and view counts, entry
 * and exit pages, browser and platform from the user agent, and bandwidth in KB.
 */
using System;
using System.Collections;
using System.Data;
using EvbeDex.Common;
using RalveLia.Config.Remoting.POCO;
using SStatSvc.Communication;
using SStatSvc.Config;
using SStatSvc.LogFiles.Smarter;
using SStatSvc.LogFiles.Smarter.Lookups;

namespace SStatSvc.Queries
{
    /// <summary>
    /// Recent visitors: the sessions stored for the days of the range, latest first.
    /// </summary>
    public class CurrentSessions
    {
        private CurrentSessions()
        {
        }

        public static void fActiveSessions(StatsQuery query, ref QueryDataReturn ret)
        {
            SiteSettings details = query.details;
            LookupSupport qs = new LookupSupport(details);
            LookupFile_String_ByID lookupPath = LookupSupport.GetURIStemLookup_ByID(details);
            Lookup_ClientIP lookupClientIP = new Lookup_ClientIP();

            // A session stored on two days is kept once, as read from the later day.
            Hashtable sessions = new Hashtable();
            // sessionDays records the day each kept session came from; the row loop needs it to
            // point the day-keyed lookups.
            Hashtable sessionDays = new Hashtable();
            for (DateTime day = query.dateStart; day <= query.dateEnd; day = day.AddDays(1))
            {
                SessionFileReader sr = new SessionFileReader();
                try
                {
                    sr.Load(day, details);
                }
                catch (Exception ex)
                {
                    // A failure on one day does not stop the query; the remaining days are still
                    // read.
                    SStatSvc.Utility.Log.Trace(ex);
                    continue;
                }
                foreach (SessionItemRecord item in sr.AllSessionValues)
                {
                    // Days are read in ascending order, so a session ID found again on a later day
                    // replaces the earlier record and day.
                    sessions[item.SessionID] = item;
                    sessionDays[item.SessionID] = day;
                }
            }
            ArrayList items = new ArrayList(sessions.Values);
            // LatestFirst compares the second item against the first, so the ArrayList sorts by
            // SessionEnd in descending order.
            items.Sort(new LatestFirst());

            DataTable dt = new DataTable("results");
            dt.Columns.Add("IP", typeof(string));
            dt.Columns.Add("DateFirstHit", typeof(DateTime));
            dt.Columns.Add("DateLastHit", typeof(DateTime));
            dt.Columns.Add("Hits", typeof(int));
            dt.Columns.Add("Views", typeof(int));
            dt.Columns.Add("EntryPoint", typeof(string));
            dt.Columns.Add("CurrentPage", typeof(string));
            dt.Columns.Add("Browser", typeof(string));
            dt.Columns.Add("Platform", typeof(string));
            dt.Columns.Add("Bandwidth", typeof(double));
            foreach (SessionItemRecord item in items)
            {
                // The lookups are kept by day, so they are pointed at the day the session was read from.
                qs.Day = (DateTime)sessionDays[item.SessionID];
                lookupPath.Day = qs.Day;
                DataRow row = dt.NewRow();
                row[0] = lookupClientIP.GetValue(item.ClientIPID);
                // Stored times are UTC; the site's time zone gives the times shown.
                row[1] = details.StatTime(item.SessionBegin);
                row[2] = details.StatTime(item.SessionEnd);
                // Hits is the number of entries in the session's URI stem path.
                row[3] = item.URIStemPath.Count;
                row[4] = item.TotalPageViews(lookupPath, details);
                row[5] = item.EntryPage(lookupPath, details);
                row[6] = item.ExitPage(lookupPath, details);
                UserAgentInfo uai = MasterUserAgentList.instance.GetUserAgentInfo(qs.UserAgents.GetValue(item.UserAgentID));
                // Trim removes the joining space when the browser or the version is empty.
                row[7] = (uai.browser + " " + uai.browserversion).Trim();
                row[8] = uai.platform;
                row[9] = MathFunctions.BytesToKBytes(item.Bandwidth);
                dt.Rows.Add(row);
            }
            ret.TableData = dt;
        }

        /// <summary>
        /// Sessions with equal SessionEnd keep no set order, because ArrayList.Sort is not stable.
        /// </summary>
        private class LatestFirst : IComparer
        {
            public int Compare(object a, object b)
            {
                return ((SessionItemRecord)b).SessionEnd.CompareTo(((SessionItemRecord)a).SessionEnd);
            }
        }
    }
}
