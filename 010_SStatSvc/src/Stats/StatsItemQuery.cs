using System;
using RalveLia.Config.Remoting.POCO;
using SStatSvc.Communication;
using SStatSvc.Config;
using SStatSvc.SQL;

namespace SStatSvc.Stats
{
    /// <summary>
    /// The query side of a stats item: the tables it answers for and the query it runs on them.
    /// </summary>
    public class StatsItemQuery
    {
        /// <summary>
        /// Lowercase names of the tables (functions) this item answers for.
        /// </summary>
        public string[] TableNames = new string[0];

        /// <summary>
        /// Progress of the running query; replaced by the task's own status when a task runs it.
        /// </summary>
        public QueryTaskStatus TaskStatus = new QueryTaskStatus();

        /// <summary>
        /// True if this item answers queries for the table.
        /// </summary>
        public bool Supports(string tableName)
        {
            foreach (string name in TableNames)
            {
                if (string.Compare(name, tableName.Trim(), true) == 0)
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Runs a select query against this item's stats for the date range.
        /// </summary>
        public virtual QueryDataReturn ExecuteQuery(SQLSelectQuery qi, SiteSettings details, DateTime dateStart, DateTime dateEnd, int topCount, QueryTask task)
        {
            return new QueryDataReturn();
        }

        /// <summary>
        /// Header dates of a daily stats file: the whole of the given day.
        /// </summary>
        public static void GetDailyHeaderDates(ref DateTime dateStart, ref DateTime dateEnd, DateTime day)
        {
            dateStart = day.Date;
            dateEnd = day.Date.AddDays(1).AddTicks(-1);
        }

        /// <summary>
        /// Header dates of a monthly stats file: the whole month the day is in.
        /// </summary>
        public static void GetMonthlyHeaderDates(ref DateTime dateStart, ref DateTime dateEnd, DateTime day)
        {
            dateStart = new DateTime(day.Year, day.Month, 1);
            dateEnd = dateStart.AddMonths(1).AddTicks(-1);
        }

        /// <summary>
        /// The lowercased host of a URL: "http://www.example.com/a/b.html?x=1" gives "www.example.com".
        /// </summary>
        public static string ParseHostName(string url)
        {
            if (url == null)
                return "";
            string host = url.Trim();
            int idx = host.IndexOf("://");
            if (idx != -1)
                host = host.Substring(idx + 3);
            idx = host.IndexOfAny(new char[] { '/', '\\', '?', '#' });
            if (idx != -1)
                host = host.Substring(0, idx);
            return host.ToLower();
        }
    }
}
