/*
 * Builds visit-length and page-views-per-visit result tables for a stats query by walking each day
 * from the query's start date to its end date, loading that day's stored integer stats records and
 * aggregating their Value and Sessions. Each public method fills ret.TableData with one report's
 * DataTable: sessions grouped by page-view count or by 60-unit Value bucket, and average visit
 * length per day, per weekday or per calendar month. The page-views report reads records through
 * the private helper at the end, which filters them with the query's where test and groups them by
 * Value before they are sorted and limited.
 */
using System;
using System.Collections;
using System.Data;
using RalveLia.Config.Remoting.Interfaces; using RalveLia.Config.Remoting.POCO;
using SStatSvc.Communication;
using SStatSvc.Stats;

namespace SStatSvc.Queries
{
	/// <summary>
	/// Core Query
	/// </summary>
	public class VisitLength
	{
		public VisitLength()
		{
		}

        /// <summary>
        /// Groups page-view records by their views-per-visit value, then sorts and limits the rows
        /// through CommonQueryFunctions and fills the footer from the same interim object.
        /// </summary>
        public static void fSessionPageViews(StatsQuery query, ref QueryDataReturn ret)
        {
            SessionPageViewsStatsItem d = new SessionPageViewsStatsItem(query.details);
            Hashtable visits = GetIntStatsItemHTForPageViewsPerVisit(query, d, "viewsDuringVisit");



            // The interim instance is passed to SortAndLimitDataTable before
            // FinalizeAndRetrieveTable is called on it, so the footer is taken after sorting and
            // limiting.
            CommonQueryFunctions interim = new CommonQueryFunctions();
            DataTable ht = CommonQueryFunctions.HashtableToDataTable(visits, "viewsDuringVisit");

            ret.TableData = CommonQueryFunctions.SortAndLimitDataTable(ht, interim, query);
            ret.FooterData = interim.FinalizeAndRetrieveTable();
            query.AlreadySorted = true;
         
        }

        /// <summary>
        /// Counts sessions per length bucket across the date range, merging all days into one
        /// Hashtable keyed by the bucket number as a string.
        /// </summary>
        public static void fSessionVisitLength(StatsQuery query, ref QueryDataReturn ret)
        {
            SessionVisitLengthStatsItem d = new SessionVisitLengthStatsItem(query.details);
            DateTime d1;

            Hashtable visits = new Hashtable();
            MonthlyStatCounts monthSum;
            for (d1 = query.dateStart; d1 <= query.dateEnd; d1 = d1.AddDays(1))
            {
                d.Load(d1);

                foreach (IntStatsItemRecord item in d.WrapperLookup.Values)
                {
                    // The bucket is whole-number Value/60 plus one, so Value 0 to 59 lands in "1",
                    // 60 to 119 in "2" and 125 in "3".
                    string itemKey = (item.Value / 60 + 1).ToString();

                    // Only a newly created entry is stored in the table, and only when its count
                    // after this record is nonzero; an existing entry is updated through the
                    // object read from the table and is not reassigned.
                    bool itemMayHaveChanged = false;
                    if (visits.ContainsKey(itemKey))
                    {
                        monthSum = (MonthlyStatCounts)visits[itemKey];
                    }
                    else
                    {
                        monthSum = new MonthlyStatCounts();
                        itemMayHaveChanged = true;
                    }
                    monthSum.Sessions[0] += item.Sessions;

                    //Remove unwated results
                    if (monthSum.Sessions[0] == 0)
                        itemMayHaveChanged = false;

                    if (itemMayHaveChanged)
                        visits[itemKey] = monthSum;
                }
            }

            // Convert to Datatable results
            DataTable ht = new DataTable("results");
            ht.Columns.Add("Minutes", typeof(int));
            ht.Columns.Add("Visits", typeof(Int64));

            foreach (string month in visits.Keys)
            {
                monthSum = (MonthlyStatCounts)visits[month];
                DataRow nr = ht.NewRow();
                // Keys are converted back to int for the Minutes column; rows come out in
                // Hashtable enumeration order, not sorted.
                nr[0] = Convert.ToInt32(month);
                // A stored zero count is reported as 1.
                if (monthSum.Sessions[0] == 0) monthSum.Sessions[0] = 1;
                nr[1] = monthSum.Sessions[0];
                ht.Rows.Add(nr);
            }
            ret.TableData = ht;
        }

        /// <summary>
        /// Emits one row per day in the range, including days with no records, with that day's
        /// total sessions and the session-weighted average of Value.
        /// </summary>
        public static void fAverageVisitLengthByDay(StatsQuery query, ref QueryDataReturn ret)
        {
            SessionVisitLengthStatsItem l = new SessionVisitLengthStatsItem(query.details);
            DateTime d1;

            DataTable ht;
            DataRow nr;
            long totalTime = 0;
            long visits = 0;
            ht = new DataTable("results");
            ht.Columns.Add("Day", typeof(long));
            ht.Columns.Add("Visits", typeof(Int64));
            ht.Columns.Add("AvgVisitLengthSeconds", typeof(Int64));
            ht.Columns.Add("AvgVisitLengthMinutes", typeof(Int64));


            for (d1 = query.dateStart; d1 <= query.dateEnd; d1 = d1.AddDays(1))
            {
                l.Load(d1);
                totalTime = 0;
                visits = 0;
                foreach (IntStatsItemRecord item in l.WrapperLookup.Values)
                {
                    // Each record stands for Sessions visits of length Value, so its share of the
                    // total is Value times Sessions; for example Value 30 with 2 sessions plus
                    // Value 90 with 1 session gives 150 over 3 visits.
                    totalTime += item.Value * item.Sessions;
                    visits += item.Sessions;
                }
                nr = ht.NewRow();
                // Day holds the date's midnight as a Windows file time in 100-nanosecond ticks.
                nr[0] = d1.Date.ToFileTimeUtc();
                nr[1] = visits;
                // A day without sessions gets zero averages instead of a division by zero.
                if (visits > 0)
                {
                    // Seconds are rounded from a floating-point division, while minutes use
                    // whole-number division first, so the example above gives 50 seconds and
                    // 150/3/60 = 0 minutes.
                    nr[2] = Math.Round((double)(totalTime) / visits);
                    nr[3] = Math.Ceiling((double)(totalTime / visits / 60));
                }
                else
                {
                    nr[2] = 0;
                    nr[3] = 0;
                }
                ht.Rows.Add(nr);
            }
            ret.TableData = ht;
        }

        /// <summary>
        /// Adds every day's records into one of seven buckets chosen by DayOfWeek (Sunday is 0), so
        /// several weeks of the range fold together, then writes seven rows in Sunday-to-Saturday
        /// order with WeekDayInt holding the index.
        /// </summary>
        public static void fAverageVisitLengthByDayOfWeek(StatsQuery query, ref QueryDataReturn ret)
        {
            SessionVisitLengthStatsItem l = new SessionVisitLengthStatsItem(query.details);
            DateTime d1;

            DataTable ht;
            DataRow nr;
            long[] totalTime = new long[7];
            long[] visits = new long[7];
            Array.Clear(totalTime, 0, 7);
            Array.Clear(visits, 0, 7);
            ht = new DataTable("results");
            ht.Columns.Add("Visits", typeof(Int64));
            ht.Columns.Add("AvgVisitLengthSeconds", typeof(Int64));
            ht.Columns.Add("AvgVisitLengthMinutes", typeof(Int64));
            ht.Columns.Add("WeekDayInt", typeof(int));

            for (d1 = query.dateStart; d1 <= query.dateEnd; d1 = d1.AddDays(1))
            {
                l.Load(d1);
                foreach (IntStatsItemRecord item in l.WrapperLookup.Values)
                {
                    totalTime[(int)(d1.DayOfWeek)] += item.Value * item.Sessions;
                    visits[(int)(d1.DayOfWeek)] += item.Sessions;
                }
            }

            for (int i = 0; i < 7; i++)
            {
                nr = ht.NewRow();
                nr[0] = visits[i];
                nr[3] = i;
                // Weekdays with no sessions, including weekdays absent from a short range, get
                // zero averages.
                if (visits[i] > 0)
                {
                    nr[1] = Math.Round((double)(totalTime[i]) / visits[i]);
                    nr[2] = Math.Ceiling((double)(totalTime[i] / visits[i] / 60));
                }
                else
                {
                    nr[1] = 0;
                    nr[2] = 0;
                }
                ht.Rows.Add(nr);
            }
            ret.TableData = ht;
        }

        /// <summary>
        /// Produces one row per calendar month touched by the range, adding each day's sessions and
        /// weighted time into that month's row as the days are read.
        /// </summary>
        public static void fAverageVisitLengthByMonth(StatsQuery query, ref QueryDataReturn ret)
        {
            SessionVisitLengthStatsItem l = new SessionVisitLengthStatsItem(query.details);
            DateTime d1;

            DataTable ht;
            DataRow nr = null;

            string[] Longmonths = { "January", "February", "March", "April", "May", "June", "July", "August", "September", "October", "November", "December" };
            string[] ShortMonths = { "Jan", "Feb", "Mar", "Apr", "May", "Jun", "Jul", "Aug", "Sep", "Oct", "Nov", "Dec" };
            string[] ShorterMonths = { "J", "F", "M", "A", "M", "J", "J", "A", "S", "O", "N", "D" };

            ht = new DataTable("results");
            ht.Columns.Add("LongMonth");
            ht.Columns.Add("ShortMonth");
            ht.Columns.Add("ShorterMonth");
            ht.Columns.Add("Year");
            ht.Columns.Add("Visits", typeof(Int64));
            ht.Columns.Add("TotalTime", typeof(Int64));
            ht.Columns.Add("AvgVisitLengthSeconds", typeof(Int64));
            ht.Columns.Add("AvgVisitLengthMinutes", typeof(Int64));
            ht.Columns.Add("Date", typeof(long));

            // The walk is widened to whole months: it starts on the first of the start month and
            // runs through the last day of the end month, so days outside the requested dates are
            // counted too.
            d1 = new DateTime(query.dateStart.Year, query.dateStart.Month, 1);

            int lastMonth = 0;
            for (; d1 <= new DateTime(query.dateEnd.Year, query.dateEnd.Month, DateTime.DaysInMonth(query.dateEnd.Year, query.dateEnd.Month)); d1 = d1.AddDays(1))
            {
                l.Load(d1);
                // A change in month number starts a new row; nr keeps pointing at it so the
                // following days of that month add into it.
                if (d1.Month != lastMonth)
                {
                    lastMonth = d1.Month;
                    nr = ht.NewRow();
                    nr[0] = Longmonths[lastMonth - 1];
                    nr[1] = ShortMonths[lastMonth - 1];
                    nr[2] = ShorterMonths[lastMonth - 1];
                    nr[3] = d1.Year;
                    // Counters are seeded with int 0, but the Int64 columns store them as long,
                    // which the (long) unboxing casts below depend on.
                    nr[4] = 0;
                    nr[5] = 0;
                    nr[6] = 0;
                    nr[7] = 0;
                    nr[8] = new DateTime(d1.Year, d1.Month, 1).ToFileTimeUtc();
                    ht.Rows.Add(nr);
                }

                foreach (IntStatsItemRecord item in l.WrapperLookup.Values)
                {
                    nr[4] = (long)nr[4] + item.Sessions;
                    nr[5] = (long)nr[5] + item.Value * item.Sessions;
                    // Averages are recomputed after every record so the row is current whenever
                    // the month ends; seconds and minutes are rounded the same way as in the daily
                    // report.
                    if ((long)nr[4] > 0)
                    {
                        nr[6] = Math.Round((double)(long)nr[5] / (long)nr[4]);
                        nr[7] = Math.Ceiling((double)((long)nr[5] / (long)nr[4] / 60));
                    }
                    else
                    {
                        nr[6] = 0;
                        nr[7] = 0;
                    }
                }
            }
            ret.TableData = ht;



        }

        #region Generic Sums
        /// <summary>
        /// Reads each day's records one at a time, keeps those whose Value passes the query's where
        /// test on primaryColName, and sums Bandwidth, Hits and Sessions per distinct Value across
        /// all days, keyed by Value as a string.
        /// </summary>
        private static Hashtable GetIntStatsItemHTForPageViewsPerVisit(StatsQuery query, DailyTotalStatsBase statsitem, string primaryColName)
        {
            DateTime d1;

            Hashtable Results = new Hashtable();

            for (d1 = query.dateStart; d1 <= query.dateEnd; d1 = d1.AddDays(1))
            {
                try
                {
                    // The item is cleared before each day is opened, and the finally block closes
                    // it even if reading throws.
                    statsitem.Clear();
                    statsitem.OpenForReading(d1);
                    DailyTotalStatsRecordBase statsitemMain;
                    IntStatsItemRecord record;
                    // ReadOne returns null at the end of the day's data; every record is cast to
                    // IntStatsItemRecord, so a record of another type throws.
                    while ((record = (IntStatsItemRecord)statsitem.ReadOne()) != null)
                    {
                        if (query.qi.ValuePassesWhere(primaryColName, record.Value))
                        {
                            // This is the actual condition that makes sure this funciton is inclusive, IE this uses the viewsDuringVisit
                            // value to ensure proper grouping. The other functions use the record.key
                            // If we use record.key will will just get the same result as session views
                            statsitemMain = (DailyTotalStatsRecordBase)Results[record.Value.ToString()];
                            if (statsitemMain == null)
                            {
                                statsitemMain = new DailyTotalStatsRecordBase();
                                Results[record.Value.ToString()] = statsitemMain;
                            }

                            statsitemMain.Bandwidth += record.Bandwidth;
                            statsitemMain.Hits += record.Hits;
                            statsitemMain.Sessions += record.Sessions;
                            //This is set directly instead of having IntStatsItemRecord store it since it's not needed anywhere else
                            statsitemMain.PageViews = record.Value;
                            
                        }
                    }
                }
                finally
                {
                    statsitem.CloseForReading();
                }
            }
            return Results;
        }
        #endregion Generic Sums
    }
}
