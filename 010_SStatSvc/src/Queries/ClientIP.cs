/*
 * Answers client IP queries by reading each day of the query range through ReadDay, which returns
 * that day's records whose address text passes the where clause on "ip". fClientIPsTable sums
 * hits, page views, sessions and bandwidth per address. fClientIPsNumberOfVisits sums sessions per
 * address and then counts how many addresses reached each total. Both hand their table to
 * CommonQueryFunctions to sort, limit and build a footer. The four visitor queries share
 * VisitorsTable, which counts distinct addresses per day or per month, either all of them or only
 * those not seen earlier in the range. Each query makes one ClientIPStatsItem and reuses it for
 * every day.
 */
using System;
using System.Collections;
using System.Data;
using System.Net;
using EvbeDex.Common;
using RalveLia.Config.Remoting.POCO;
using SStatSvc.Communication;
using SStatSvc.Stats;

namespace SStatSvc.Queries
{
    /// <summary>
    /// Queries over the daily client IP stats: top IPs, visits per visitor, unique and new visitors.
    /// A visitor is one client IP.
    /// </summary>
    public class ClientIP
    {
        /// <summary>
        /// The constructor is private, so no instances can be made; every member is static.
        /// </summary>
        private ClientIP()
        {
        }

        /// <summary>
        /// Reads one day's client IP records that pass the where clause on "ip", keyed by the
        /// encoded address.
        /// </summary>
        private static Hashtable ReadDay(StatsQuery query, ClientIPStatsItem csi, DateTime day)
        {
            Hashtable ht = new Hashtable();
            try
            {
                // The same item is used for every day of a query, so it is cleared before the next
                // day is opened.
                csi.Clear();
                csi.OpenForReading(day);
                ClientIPStatsItemRecord rec;
                while ((rec = (ClientIPStatsItemRecord)csi.ReadOne()) != null)
                {
                    // The where clause is tested against the address text that IPAddress gives,
                    // not the stored value; a later record with the same key replaces an earlier
                    // one in the table.
                    if (query.qi.ValuePassesWhere("ip", new IPAddress(rec.ClientIP).ToString()))
                        ht[rec.ClientIP] = rec;
                }
            }
            finally
            {
                // The finally block closes the day even when reading or the where check throws.
                csi.CloseForReading();
            }
            return ht;
        }

        /// <summary>
        /// Totals per client IP over the range.
        /// </summary>
        public static void fClientIPsTable(StatsQuery query, ref QueryDataReturn ret)
        {
            ClientIPStatsItem csi = new ClientIPStatsItem(query.details);
            Hashtable totals = new Hashtable();
            // The range is inclusive of both ends; if dateStart is after dateEnd, no day is read
            // and the table has no rows.
            for (DateTime day = query.dateStart; day <= query.dateEnd; day = day.AddDays(1))
            {
                foreach (ClientIPStatsItemRecord rec in ReadDay(query, csi, day).Values)
                {
                    // Totals are keyed by the address text, so the same client on several days
                    // adds into one row.
                    string ip = new IPAddress(rec.ClientIP).ToString();
                    DailyTotalStatsRecordBase total = (DailyTotalStatsRecordBase)totals[ip];
                    if (total == null)
                    {
                        total = new DailyTotalStatsRecordBase();
                        totals[ip] = total;
                    }
                    total.Hits += rec.Hits;
                    total.PageViews += rec.PageViews;
                    total.Sessions += rec.Sessions;
                    total.Bandwidth += rec.Bandwidth;
                }
            }

            // The same cqf instance is given to SortAndLimitDataTable and then yields the footer,
            // so these two calls stay in this order.
            CommonQueryFunctions cqf = new CommonQueryFunctions();
            DataTable dt = CommonQueryFunctions.HashtableToDataTable(totals, "IP");
            ret.TableData = CommonQueryFunctions.SortAndLimitDataTable(dt, cqf, query);
            ret.FooterData = cqf.FinalizeAndRetrieveTable();
            query.AlreadySorted = true;
        }

        /// <summary>
        /// How many visitors came how many times: one row per number of visits in the range.
        /// </summary>
        public static void fClientIPsNumberOfVisits(StatsQuery query, ref QueryDataReturn ret)
        {
            ClientIPStatsItem csi = new ClientIPStatsItem(query.details);
            Hashtable visitsPerIP = new Hashtable();
            for (DateTime day = query.dateStart; day <= query.dateEnd; day = day.AddDays(1))
            {
                foreach (ClientIPStatsItemRecord rec in ReadDay(query, csi, day).Values)
                {
                    object visits = visitsPerIP[rec.ClientIP];
                    // Visits are sessions summed over all days for one stored address; for
                    // example, 2 sessions on one day and 3 on the next give 5.
                    visitsPerIP[rec.ClientIP] = (visits == null ? 0L : (long)visits) + rec.Sessions;
                }
            }

            // SortedList keeps visit totals in ascending order, so rows go to
            // SortAndLimitDataTable from fewest visits upward.
            SortedList visitors = new SortedList();
            foreach (long visits in visitsPerIP.Values)
            {
                // Addresses with zero sessions are left out; for example, totals 5, 5, 0 and 1
                // give the rows (1, 1) and (5, 2).
                if (visits > 0)
                    visitors[visits] = (visitors.ContainsKey(visits) ? (long)visitors[visits] : 0L) + 1;
            }

            DataTable dt = new DataTable("results");
            dt.Columns.Add("NumberOfVisits", typeof(long));
            dt.Columns.Add("Visitors", typeof(long));
            foreach (DictionaryEntry de in visitors)
                dt.Rows.Add(new object[] { de.Key, de.Value });

            CommonQueryFunctions cqf = new CommonQueryFunctions();
            ret.TableData = CommonQueryFunctions.SortAndLimitDataTable(dt, cqf, query);
            ret.FooterData = cqf.FinalizeAndRetrieveTable();
            query.AlreadySorted = true;
        }

        public static void fUniqueVisitorsByDay(StatsQuery query, ref QueryDataReturn ret)
        {
            VisitorsTable(query, ref ret, false, false);
        }

        public static void fUniqueVisitorsByMonth(StatsQuery query, ref QueryDataReturn ret)
        {
            VisitorsTable(query, ref ret, true, false);
        }

        public static void fNewVisitorsByDay(StatsQuery query, ref QueryDataReturn ret)
        {
            VisitorsTable(query, ref ret, false, true);
        }

        public static void fNewVisitorsByMonth(StatsQuery query, ref QueryDataReturn ret)
        {
            VisitorsTable(query, ref ret, true, true);
        }

        /// <summary>
        /// Distinct client IPs per day ("Day") or per month ("Date"), as UTC file times like the
        /// activity tables. With newOnly, an IP counts only in the period it was first seen in the
        /// range.
        /// </summary>
        private static void VisitorsTable(StatsQuery query, ref QueryDataReturn ret, bool byMonth, bool newOnly)
        {
            ClientIPStatsItem csi = new ClientIPStatsItem(query.details);
            DataTable dt = new DataTable("results");
            dt.Columns.Add(byMonth ? "Date" : "Day", typeof(long));
            dt.Columns.Add("Visitors", typeof(long));

            Hashtable seenInRange = new Hashtable();
            Hashtable seenInPeriod = new Hashtable();
            DataRow row = null;
            DateTime period = DateTime.MinValue;
            for (DateTime day = query.dateStart; day <= query.dateEnd; day = day.AddDays(1))
            {
                // The period is the first of the month, or the day's own date when counting by
                // day.
                DateTime thisPeriod = byMonth ? new DateTime(day.Year, day.Month, 1) : day.Date;
                // Days advance one at a time, so each period gets exactly one row; a period with
                // no records still gets a row holding 0.
                if (row == null || thisPeriod != period)
                {
                    period = thisPeriod;
                    // seenInPeriod is reset for each period so an address counts once per period;
                    // seenInRange is never reset, so with newOnly an address counts only in the
                    // first period it appears.
                    seenInPeriod.Clear();
                    row = dt.NewRow();
                    row[0] = period.ToFileTimeUtc();
                    row[1] = 0L;
                    dt.Rows.Add(row);
                }
                foreach (ClientIPStatsItemRecord rec in ReadDay(query, csi, day).Values)
                {
                    // For example, by day, an address seen on the 1st and the 2nd counts on both
                    // days, but with newOnly it counts only on the 1st.
                    if (seenInPeriod.ContainsKey(rec.ClientIP) || (newOnly && seenInRange.ContainsKey(rec.ClientIP)))
                        continue;
                    seenInPeriod[rec.ClientIP] = 1;
                    seenInRange[rec.ClientIP] = 1;
                    row[1] = (long)row[1] + 1;
                }
            }

            // This table skips SortAndLimitDataTable, so its rows stay in date order and no footer
            // is set.
            ret.TableData = dt;
        }
    }
}
