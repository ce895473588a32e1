/*
 * Builds result tables for site-activity statistics queries. Each public static handler takes a
 * StatsQuery and walks its date range one day at a time, loading that day's record through
 * ActivityStatsItem or ActivityStatsItem_Spider. It sums the day's 24 hourly slots and groups the
 * sums by site, month, week, weekday, day or hour. The finished table goes into ret.TableData, and
 * most handlers then pass every row's Visits, Views, Hits and Bandwidth to a CommonQueryFunctions
 * instance whose finalized table becomes ret.FooterData. The _Spider handlers repeat their plain
 * twins except for the loader type, and the three calculate helpers at the end do the per-site
 * range sums for the grand-total handlers.
 */
using System;
using System.Data;

using EvbeDex.Common;

using RalveLia.Config.Remoting.Interfaces; using RalveLia.Config.Remoting.POCO;

using SStatSvc.Communication;
using SStatSvc.Config;
using SStatSvc.Control;
using SStatSvc.Stats;

namespace SStatSvc.Queries
{
	/// <summary>
	/// Activity class for generating data tables for common queries
	/// </summary>
	/// <remarks>
	/// Various overloads can be used to generate the query.
	/// </remarks>
	public class Activity
	{
		#region Constructor
		/// <summary>
		/// Initializes a new instance of the <see cref="Activity"/> class.
		/// </summary>
		private Activity()
		{
		}
		#endregion

		#region fBandwidthGrandTotalForAllSites
		/// <summary>
		/// Bandwidth grand total for all sites function
		/// </summary>
		/// <param name="query">Query to process</param>
		/// <param name="ret">QueryDataReturn object</param>
		public static void fBandwidthGrandTotalForAllSites(StatsQuery query, ref QueryDataReturn ret)
		{
			// Produces one row per entry in ServiceWorker.AllSiteSettings, with SiteID, domain
			// name, and bandwidth and raw bandwidth over the query range as returned by the
			// helpers; no footer table is set.
			DataTable table;

			table = new DataTable("results");
			table.Columns.Add("SiteID", typeof(System.Int32));
			table.Columns.Add("SiteName");
			table.Columns.Add("Bandwidth", typeof(double));
			table.Columns.Add("RawBandwidth", typeof(double));

			DataRow row;

			// The lock is held for the whole loop, including every day load for every site, so
			// other code taking AllSiteSettingsLocker waits until all sites are summed and cannot
			// change the list while it is enumerated.
			lock (ServiceWorker.AllSiteSettingsLocker)
			{
				foreach (SiteSettings settings in ServiceWorker.AllSiteSettings)
				{
					row = table.NewRow();
					row[0] = settings.SiteID;
					row[1] = settings.DomainName;
					// Each helper builds its own ActivityStatsItem and loads every day in the
					// range, so each site's days are loaded once for bandwidth and again for raw
					// bandwidth.
					row[2] = calculateTotalBandwidth(settings, query.dateStart, query.dateEnd);
					row[3] = calculateTotalRawBandwidth(settings, query.dateStart, query.dateEnd);
					table.Rows.Add(row);
				}
			}
			ret.TableData = table;

		}
		#endregion

		#region fBandwidthGrandTotalForSite
		/// <summary>
		/// Bandwidth grand total for one site function
		/// </summary>
		/// <param name="query">Query to process</param>
		/// <param name="ret">QueryDataReturn object</param>
		public static void fBandwidthGrandTotalForSite(StatsQuery query, ref QueryDataReturn ret)
		{
			// Same four columns as the all-sites version, filled from query.details alone, so the
			// table always has exactly one row and no lock is taken.
			DataTable table;

			table = new DataTable("results");
			table.Columns.Add("SiteID", typeof(System.Int32));
			table.Columns.Add("SiteName");
			table.Columns.Add("Bandwidth", typeof(double));
			table.Columns.Add("RawBandwidth", typeof(double));

			DataRow row = table.NewRow();
			row[0] = query.details.SiteID;
			row[1] = query.details.DomainName;
			row[2] = calculateTotalBandwidth(query.details, query.dateStart, query.dateEnd);
			row[3] = calculateTotalRawBandwidth(query.details, query.dateStart, query.dateEnd);
			table.Rows.Add(row);

			ret.TableData = table;

		}
		#endregion

		#region fActivityGrandTotalForAllSites
		/// <summary>
		/// Activity grand totals for all sites function
		/// </summary>
		/// <param name="query">Query to process</param>
		/// <param name="ret">QueryDataReturn object</param>
		public static void fActivityGrandTotalForAllSites(StatsQuery query, ref QueryDataReturn ret)
		{
			// Columns are Double because calculateActivityTotals accumulates in doubles and writes
			// these columns by name; bandwidth here stays in raw bytes, unlike the BytesToKBytes
			// values of the bandwidth grand totals.
			DataTable table;

			table = new DataTable("results");
			table.Columns.Add("SiteID", typeof(System.Int32));
			table.Columns.Add("SiteName");
			table.Columns.Add("Hits", typeof(System.Double));
			table.Columns.Add("Views", typeof(System.Double));
			table.Columns.Add("Visits", typeof(System.Double));
			table.Columns.Add("BandwidthBytes", typeof(System.Double));
			table.Columns.Add("RawBandwidthBytes", typeof(System.Double));

			DataRow row;

			// As in fBandwidthGrandTotalForAllSites, the shared site list stays locked for the
			// full computation.
			lock (ServiceWorker.AllSiteSettingsLocker)
			{
				foreach (SiteSettings settings in ServiceWorker.AllSiteSettings)
				{
					row = table.NewRow();
					row[0] = settings.SiteID;
					row[1] = settings.DomainName;
					// The row must come from this table before the call, because the helper
					// assigns "Hits", "Views", "Visits", "BandwidthBytes" and "RawBandwidthBytes"
					// by name, and DataRow throws if a name is missing.
					calculateActivityTotals(settings, query.dateStart, query.dateEnd, row);
					table.Rows.Add(row);
				}
			}
			ret.TableData = table;
		}
		#endregion

		#region fActivityGrandTotalForSite
		/// <summary>
		/// Activity grand total for one site function
		/// </summary>
		/// <param name="query">Query to process</param>
		/// <param name="ret">QueryDataReturn object</param>
		public static void fActivityGrandTotalForSite(StatsQuery query, ref QueryDataReturn ret)
		{
			// Single-site form of the activity grand total: one row for query.details with the
			// same seven columns.
			DataTable table;

			table = new DataTable("results");
			table.Columns.Add("SiteID", typeof(System.Int32));
			table.Columns.Add("SiteName");
			table.Columns.Add("Hits", typeof(System.Double));
			table.Columns.Add("Views", typeof(System.Double));
			table.Columns.Add("Visits", typeof(System.Double));
			table.Columns.Add("BandwidthBytes", typeof(System.Double));
			table.Columns.Add("RawBandwidthBytes", typeof(System.Double));

			DataRow row = table.NewRow();
			row[0] = query.details.SiteID;
			row[1] = query.details.DomainName;
			calculateActivityTotals(query.details, query.dateStart, query.dateEnd, row);
			table.Rows.Add(row);

			ret.TableData = table;
		}
		#endregion

		#region fMonthlyTotals
		/// <summary>
		/// Monthly total function
		/// </summary>
		/// <param name="query">Query to process</param>
		/// <param name="ret">QueryDataReturn object</param>
		public static void fMonthlyTotals(StatsQuery query, ref QueryDataReturn ret)
		{
			// Produces one row per calendar month in the query, holding that month's summed hits,
			// views, visits and converted bandwidth; only month rows are ever added, never per-day
			// rows.
			ActivityStatsItem activity = new ActivityStatsItem(query.details);

			DataTable table;
			DataRow headerrow = null;
			DateTime current;
			int day;

			table = new DataTable("results");
			table.Columns.Add("Date", typeof(System.Int64));
			table.Columns.Add("Hits", typeof(System.Int64));
			table.Columns.Add("Views", typeof(System.Int64));
			table.Columns.Add("Visits", typeof(System.Int64));
			table.Columns.Add("Bandwidth", typeof(double));
			table.Columns.Add("RawBandwidth", typeof(double));

			// Iteration starts on day 1 of the start month and ends on the last day of the end
			// month. A start of 15 March and an end of 2 May therefore give rows for March, April
			// and May, each summed over every day of its month.
			current = new DateTime(query.dateStart.Year, query.dateStart.Month, 1);
			long hits;
			long pageviews;
			long sessions;
			long bytes;
			long rawbytes;
			int lastmonth = 0;
            int i;
			// The bound is the last day of dateEnd's month at midnight, and current stays at
			// midnight because it starts from a date-only value, so that last day is always
			// visited.
			while (current <= new DateTime(query.dateEnd.Year, query.dateEnd.Month, DateTime.DaysInMonth(query.dateEnd.Year, query.dateEnd.Month)))
			{
				//load up the day
				activity.Load(current);

				// Zero-based day of month: the loaded record's hourly arrays are indexed [day,
				// hour], so 5 March reads day index 4.
				day = current.Day - 1;

				//insert month header row
				if (current.Month != lastmonth)
				{
					// Because current starts on day 1, the first pass always creates a header row,
					// so headerrow is never null when the day's sums are added below.
					lastmonth = current.Month;
					headerrow = table.NewRow();
					headerrow[0] = new DateTime(current.Year, current.Month, 1).ToFileTimeUtc();
					// Zeros are stored as boxed ints, but the DataRow converts them to the Int64
					// and Double column types, which is why the later (long) and (double) unboxing
					// casts succeed.
					headerrow[1] = 0;
					headerrow[2] = 0;
					headerrow[3] = 0;
					headerrow[4] = 0;
					headerrow[5] = 0;
					table.Rows.Add(headerrow);
				}

				// Per-day sums restart at zero; only the month row carries running totals.
				hits = 0;
				pageviews = 0;
				sessions = 0;
				bytes = 0;
				rawbytes = 0;

				// All 24 hourly slots of the day are summed into longs.
				for (i = 0; i < 24; i++)
				{
					sessions += activity.record.HourlySessions[day, i];
					pageviews += activity.record.HourlyPageViews[day, i];
					hits += activity.record.HourlyHits[day, i];
					bytes += activity.record.HourlyBandwidth[day, i];
					rawbytes += activity.record.HourlyRawBandwidth[day, i];

				}

				// The day's totals are folded into the current month row. Bandwidth is converted
				// per day before being added, so a month figure is the sum of per-day converted
				// values.
				headerrow[1] = (long)headerrow[1] + hits;
				headerrow[2] = (long)headerrow[2] + pageviews;
				headerrow[3] = (long)headerrow[3] + sessions;
				headerrow[4] = (double)headerrow[4] + MathFunctions.BytesToKBytes(bytes);
				headerrow[5] = (double)headerrow[5] + MathFunctions.BytesToKBytes(rawbytes);

				current = current.AddDays(1);
			}

			// TableData is set first; the footer is then built from every month row.
			ret.TableData = table;
			CommonQueryFunctions f = new CommonQueryFunctions();
			foreach (DataRow outrow in table.Rows)
			{
				// Column 3 is Visits, 2 Views, 1 Hits and 4 Bandwidth, passed in that order with
				// raw bandwidth left out and 0 as the last argument; reordering the table's
				// columns would change what reaches the summaries.
				f.AddDataToSummaries((long)outrow[3], (long)outrow[2], (long)outrow[1], (double)outrow[4], 0);
			}

			ret.FooterData = f.FinalizeAndRetrieveTable();
		}
		/// <summary>
		/// Monthly total function
		/// </summary>
		/// <param name="query">Query to process</param>
		/// <param name="ret">QueryDataReturn object</param>
		public static void fMonthlyTotals_Spider(StatsQuery query, ref QueryDataReturn ret)
		{
			// Same as fMonthlyTotals except that days are loaded through ActivityStatsItem_Spider,
			// so month widening, row layout and footer behave the same way.
			ActivityStatsItem_Spider activity = new ActivityStatsItem_Spider(query.details);

			DataTable table;
			DataRow headerrow = null;
			DateTime current;
			int day;

			table = new DataTable("results");
			table.Columns.Add("Date", typeof(System.Int64));
			table.Columns.Add("Hits", typeof(System.Int64));
			table.Columns.Add("Views", typeof(System.Int64));
			table.Columns.Add("Visits", typeof(System.Int64));
			table.Columns.Add("Bandwidth", typeof(double));
			table.Columns.Add("RawBandwidth", typeof(double));

			// Starts on the first of the start month, so the first pass creates the first month
			// row.
			current = new DateTime(query.dateStart.Year, query.dateStart.Month, 1);
			long hits;
			long pageviews;
			long sessions;
			long bytes;
			long rawbytes;
			int lastmonth = 0;
            int i;
			while (current <= new DateTime(query.dateEnd.Year, query.dateEnd.Month, DateTime.DaysInMonth(query.dateEnd.Year, query.dateEnd.Month)))
			{
				//load up the day
				activity.Load(current);

				// Day index for the record's [day, hour] arrays; the 1st of a month maps to 0.
				day = current.Day - 1;

				//insert month header row
				if (current.Month != lastmonth)
				{
					// Runs on each change of month; the first pass always enters here.
					lastmonth = current.Month;
					headerrow = table.NewRow();
					headerrow[0] = new DateTime(current.Year, current.Month, 1).ToFileTimeUtc();
					headerrow[1] = 0;
					headerrow[2] = 0;
					headerrow[3] = 0;
					headerrow[4] = 0;
					headerrow[5] = 0;
					table.Rows.Add(headerrow);
				}

				hits = 0;
				pageviews = 0;
				sessions = 0;
				bytes = 0;
				rawbytes = 0;

				for (i = 0; i < 24; i++)
				{
					sessions += activity.record.HourlySessions[day, i];
					pageviews += activity.record.HourlyPageViews[day, i];
					hits += activity.record.HourlyHits[day, i];
					bytes += activity.record.HourlyBandwidth[day, i];
					rawbytes += activity.record.HourlyRawBandwidth[day, i];

				}

				// The month row accumulates per-day converted bandwidth, as in the non-spider
				// version.
				headerrow[1] = (long)headerrow[1] + hits;
				headerrow[2] = (long)headerrow[2] + pageviews;
				headerrow[3] = (long)headerrow[3] + sessions;
				headerrow[4] = (double)headerrow[4] + MathFunctions.BytesToKBytes(bytes);
				headerrow[5] = (double)headerrow[5] + MathFunctions.BytesToKBytes(rawbytes);

				current = current.AddDays(1);
			}

			ret.TableData = table;

			// The footer gets Visits, Views, Hits and Bandwidth of each month row; raw bandwidth
			// is not passed.
			CommonQueryFunctions f = new CommonQueryFunctions();
			foreach (DataRow outrow in table.Rows)
			{
				f.AddDataToSummaries((long)outrow[3], (long)outrow[2], (long)outrow[1], (double)outrow[4], 0);
			}

			ret.FooterData = f.FinalizeAndRetrieveTable();
		}
		#endregion

		#region fWeeklyTotals
		/// <summary>
		/// Weekly totals function
		/// </summary>
		/// <param name="query">Query to process</param>
		/// <param name="ret">QueryDataReturn object</param>
		public static void fWeeklyTotals(StatsQuery query, ref QueryDataReturn ret)
		{
			// Groups days into Sunday-to-Saturday weeks, one row per week keyed by the Sunday's
			// file time.
			ActivityStatsItem activity = new ActivityStatsItem(query.details);

			DataTable table;
			DataRow headerrow = null;
			DateTime current;
			int day;

			table = new DataTable("results");
			table.Columns.Add("Date", typeof(System.Int64));
			table.Columns.Add("Hits", typeof(System.Int64));
			table.Columns.Add("Views", typeof(System.Int64));
			table.Columns.Add("Visits", typeof(System.Int64));
			table.Columns.Add("Bandwidth", typeof(double));
			table.Columns.Add("RawBandwidth", typeof(double));

			// Moves the start back to the nearest Sunday on or before dateStart: a Wednesday start
			// steps back three days. The time of day is kept.
			current = query.dateStart;
			while (current.DayOfWeek != DayOfWeek.Sunday)
				current = current.AddDays(-1);

			long hits;
			long pageviews;
			long sessions;
			long bytes;
			long rawbytes;
			// Moves the end forward to the Saturday on or after dateEnd, so the last week is
			// complete and days outside the requested range are counted too.
			DateTime end = query.dateEnd;
			while (end.DayOfWeek != DayOfWeek.Saturday)
				end = end.AddDays(1);
            int i;
			// The loop compares full DateTime values: current carries dateStart's time of day and
			// end carries dateEnd's. The closing Saturday is therefore included only when
			// dateStart's time is not later than dateEnd's.
			while (current <= end)
			{
				//load up the day
				activity.Load(current);

				// Weeks can cross a month boundary, and the index comes from current's own day of
				// month, so 31 March gives 30 and 1 April gives 0.
				day = current.Day - 1;

				//insert week header row
				if (current.DayOfWeek == DayOfWeek.Sunday)
				{
					// Because current was rolled back to a Sunday, the first pass creates this row
					// before any day's sums are added to it.
					headerrow = table.NewRow();
					// .Date drops the time carried from dateStart, so each week key is midnight of
					// its Sunday.
					headerrow[0] = current.Date.ToFileTimeUtc();
					headerrow[1] = 0;
					headerrow[2] = 0;
					headerrow[3] = 0;
					headerrow[4] = 0;
					headerrow[5] = 0;
					table.Rows.Add(headerrow);
				}

				hits = 0;
				pageviews = 0;
				sessions = 0;
				bytes = 0;
				rawbytes = 0;

				for (i = 0; i < 24; i++)
				{
					sessions += activity.record.HourlySessions[day, i];
					pageviews += activity.record.HourlyPageViews[day, i];
					hits += activity.record.HourlyHits[day, i];
					bytes += activity.record.HourlyBandwidth[day, i];
					rawbytes += activity.record.HourlyRawBandwidth[day, i];

				}

				// The day's totals go into the current week row; bandwidth is converted per day
				// before it is added.
				headerrow[1] = (long)headerrow[1] + hits;
				headerrow[2] = (long)headerrow[2] + pageviews;
				headerrow[3] = (long)headerrow[3] + sessions;
				headerrow[4] = (double)headerrow[4] + MathFunctions.BytesToKBytes(bytes);
				headerrow[5] = (double)headerrow[5] + MathFunctions.BytesToKBytes(rawbytes);

				current = current.AddDays(1);
			}

			ret.TableData = table;
			// One footer entry per week row, raw bandwidth excluded.
			CommonQueryFunctions f = new CommonQueryFunctions();
			foreach (DataRow outrow in table.Rows)
			{
				f.AddDataToSummaries((long)outrow[3], (long)outrow[2], (long)outrow[1], (double)outrow[4], 0);
			}

			ret.FooterData = f.FinalizeAndRetrieveTable();
		}
		/// <summary>
		/// Weekly totals function
		/// </summary>
		/// <param name="query">Query to process</param>
		/// <param name="ret">QueryDataReturn object</param>
		public static void fWeeklyTotals_Spider(StatsQuery query, ref QueryDataReturn ret)
		{
			// Spider-loader counterpart of fWeeklyTotals, with the same Sunday-to-Saturday
			// widening and week rows.
			ActivityStatsItem_Spider activity = new ActivityStatsItem_Spider(query.details);

			DataTable table;
			DataRow headerrow = null;
			DateTime current;
			int day;

			table = new DataTable("results");
			table.Columns.Add("Date", typeof(System.Int64));
			table.Columns.Add("Hits", typeof(System.Int64));
			table.Columns.Add("Views", typeof(System.Int64));
			table.Columns.Add("Visits", typeof(System.Int64));
			table.Columns.Add("Bandwidth", typeof(double));
			table.Columns.Add("RawBandwidth", typeof(double));

			// Rolls back to the Sunday on or before dateStart.
			current = query.dateStart;
			while (current.DayOfWeek != DayOfWeek.Sunday)
				current = current.AddDays(-1);

			long hits;
			long pageviews;
			long sessions;
			long bytes;
			long rawbytes;
			// Rolls forward to the Saturday on or after dateEnd.
			DateTime end = query.dateEnd;
			while (end.DayOfWeek != DayOfWeek.Saturday)
				end = end.AddDays(1);
            int i;
			while (current <= end)
			{
				//load up the day
				activity.Load(current);

				// Day-of-month index into the loaded record.
				day = current.Day - 1;

				//insert week header row
				if (current.DayOfWeek == DayOfWeek.Sunday)
				{
					headerrow = table.NewRow();
					// Week key is the Sunday at midnight.
					headerrow[0] = current.Date.ToFileTimeUtc();
					headerrow[1] = 0;
					headerrow[2] = 0;
					headerrow[3] = 0;
					headerrow[4] = 0;
					headerrow[5] = 0;
					table.Rows.Add(headerrow);
				}

				hits = 0;
				pageviews = 0;
				sessions = 0;
				bytes = 0;
				rawbytes = 0;

				for (i = 0; i < 24; i++)
				{
					sessions += activity.record.HourlySessions[day, i];
					pageviews += activity.record.HourlyPageViews[day, i];
					hits += activity.record.HourlyHits[day, i];
					bytes += activity.record.HourlyBandwidth[day, i];
					rawbytes += activity.record.HourlyRawBandwidth[day, i];

				}

				// Adds the day's converted sums to the current week row.
				headerrow[1] = (long)headerrow[1] + hits;
				headerrow[2] = (long)headerrow[2] + pageviews;
				headerrow[3] = (long)headerrow[3] + sessions;
				headerrow[4] = (double)headerrow[4] + MathFunctions.BytesToKBytes(bytes);
				headerrow[5] = (double)headerrow[5] + MathFunctions.BytesToKBytes(rawbytes);

				current = current.AddDays(1);
			}

			ret.TableData = table;
			// Footer from every week row.
			CommonQueryFunctions f = new CommonQueryFunctions();
			foreach (DataRow outrow in table.Rows)
			{
				f.AddDataToSummaries((long)outrow[3], (long)outrow[2], (long)outrow[1], (double)outrow[4], 0);
			}

			ret.FooterData = f.FinalizeAndRetrieveTable();
		}
		#endregion

		#region fWeekdayTotals
		/// <summary>
		/// Weekday totals function
		/// </summary>
		/// <param name="query">Query to process</param>
		/// <param name="ret">QueryDataReturn object</param>
		public static void fWeekdayTotals(StatsQuery query, ref QueryDataReturn ret)
		{
			// Sums every day of the exact range, with no widening, into seven fixed rows, one per
			// weekday.
			ActivityStatsItem activity = new ActivityStatsItem(query.details);

			DataTable table = new DataTable("results");
			table.Columns.Add("WeekDayInt", typeof(System.Int32));
			table.Columns.Add("Hits", typeof(System.Int64));
			table.Columns.Add("Views", typeof(System.Int64));
			table.Columns.Add("Visits", typeof(System.Int64));
			table.Columns.Add("Bandwidth", typeof(double));
			table.Columns.Add("RawBandwidth", typeof(double));

			DataRow row;
			DateTime current;
			int day;
			long hits;
			long pageviews;
			long sessions;
			long bytes;
			long rawbytes;
            int i;
			// Seven rows are created up front with WeekDayInt 0 to 6, matching the DayOfWeek
			// values Sunday 0 through Saturday 6, so a weekday's row index equals its enum value.
			for (i = 0; i < 7; i++)
			{
				row = table.NewRow();
				row[0] = i;
				row[1] = 0;
				row[2] = 0;
				row[3] = 0;
				row[4] = 0;
				row[5] = 0;
				table.Rows.Add(row);
			}

            int x;
			// If dateStart is after dateEnd, no day is loaded and all seven rows stay at zero.
			for (current = query.dateStart; current <= query.dateEnd; current = current.AddDays(1))
			{
				//load up the day
				activity.Load(current);

				day = current.Day - 1;

				hits = 0;
				pageviews = 0;
				sessions = 0;
				bytes = 0;
				rawbytes = 0;

				for (x = 0; x < 24; x++)
				{
					sessions += activity.record.HourlySessions[day, x];
					pageviews += activity.record.HourlyPageViews[day, x];
					hits += activity.record.HourlyHits[day, x];
					bytes += activity.record.HourlyBandwidth[day, x];
					rawbytes += activity.record.HourlyRawBandwidth[day, x];

				}

				// Selects the row by weekday: a Tuesday lands in row 2. Bandwidth is converted per
				// day, as in the monthly and weekly handlers.
				row = table.Rows[(int)current.DayOfWeek];
				row[1] = (long)row[1] + hits;
				row[2] = (long)row[2] + pageviews;
				row[3] = (long)row[3] + sessions;
				row[4] = (double)row[4] + MathFunctions.BytesToKBytes(bytes);
				row[5] = (double)row[5] + MathFunctions.BytesToKBytes(rawbytes);

			}
			ret.TableData = table;
			// The footer receives all seven rows, including weekdays with no days in the range.
			CommonQueryFunctions f = new CommonQueryFunctions();
			foreach (DataRow outrow in table.Rows)
			{
				f.AddDataToSummaries((long)outrow[3], (long)outrow[2], (long)outrow[1], (double)outrow[4], 0);
			}

			ret.FooterData = f.FinalizeAndRetrieveTable();
		}
		/// <summary>
		/// Weekday totals function
		/// </summary>
		/// <param name="query">Query to process</param>
		/// <param name="ret">QueryDataReturn object</param>
		public static void fWeekdayTotals_Spider(StatsQuery query, ref QueryDataReturn ret)
		{
			// Spider-loader version of fWeekdayTotals; rows and footer are built the same way.
			ActivityStatsItem_Spider activity = new ActivityStatsItem_Spider(query.details);

			DataTable table = new DataTable("results");
			table.Columns.Add("WeekDayInt", typeof(System.Int32));
			table.Columns.Add("Hits", typeof(System.Int64));
			table.Columns.Add("Views", typeof(System.Int64));
			table.Columns.Add("Visits", typeof(System.Int64));
			table.Columns.Add("Bandwidth", typeof(double));
			table.Columns.Add("RawBandwidth", typeof(double));

			DataRow row;
			DateTime current;
			int day;
			long hits;
			long pageviews;
			long sessions;
			long bytes;
			long rawbytes;
            int i;
			// Row index equals the DayOfWeek value, Sunday at 0.
			for (i = 0; i < 7; i++)
			{
				row = table.NewRow();
				row[0] = i;
				row[1] = 0;
				row[2] = 0;
				row[3] = 0;
				row[4] = 0;
				row[5] = 0;
				table.Rows.Add(row);
			}

            int x;
			// Exact range; the seven rows stay at zero when no day is visited.
			for (current = query.dateStart; current <= query.dateEnd; current = current.AddDays(1))
			{
				//load up the day
				activity.Load(current);

				day = current.Day - 1;

				hits = 0;
				pageviews = 0;
				sessions = 0;
				bytes = 0;
				rawbytes = 0;

				for (x = 0; x < 24; x++)
				{
					sessions += activity.record.HourlySessions[day, x];
					pageviews += activity.record.HourlyPageViews[day, x];
					hits += activity.record.HourlyHits[day, x];
					bytes += activity.record.HourlyBandwidth[day, x];
					rawbytes += activity.record.HourlyRawBandwidth[day, x];

				}

				// Weekday picks the row, so every Friday in the range adds into row 5.
				row = table.Rows[(int)current.DayOfWeek];
				row[1] = (long)row[1] + hits;
				row[2] = (long)row[2] + pageviews;
				row[3] = (long)row[3] + sessions;
				row[4] = (double)row[4] + MathFunctions.BytesToKBytes(bytes);
				row[5] = (double)row[5] + MathFunctions.BytesToKBytes(rawbytes);

			}
			ret.TableData = table;
			// Footer from all seven weekday rows.
			CommonQueryFunctions f = new CommonQueryFunctions();
			foreach (DataRow outrow in table.Rows)
			{
				f.AddDataToSummaries((long)outrow[3], (long)outrow[2], (long)outrow[1], (double)outrow[4], 0);
			}

			ret.FooterData = f.FinalizeAndRetrieveTable();
		}
		#endregion

		#region fWeekdayAverages
		/// <summary>
		/// Weekday averages function
		/// </summary>
		/// <param name="query">Query to process</param>
		/// <param name="ret">QueryDataReturn object</param>
		public static void fWeekdayAverages(StatsQuery query, ref QueryDataReturn ret)
		{
			// Like fWeekdayTotals, but each weekday's sums are divided by the number of days of
			// that weekday in the range.
			ActivityStatsItem activity = new ActivityStatsItem(query.details);


			DateTime current;
			DataTable table;
			DataRow row;

			int day;
			long hits;
			long pageviews;
			long sessions;
			long bytes;
			long rawbytes;
			// numdays[w] counts the visited days whose DayOfWeek value is w.
			int[] numdays = new int[7];
			Array.Clear(numdays, 0, 7);

			table = new DataTable("results");
			table.Columns.Add("WeekDayInt", typeof(System.Int32));
			table.Columns.Add("Hits", typeof(System.Int64));
			table.Columns.Add("Views", typeof(System.Int64));
			table.Columns.Add("Visits", typeof(System.Int64));
			table.Columns.Add("Bandwidth", typeof(double));
			table.Columns.Add("RawBandwidth", typeof(double));

            int i;
			for (i = 0; i < 7; i++)
			{
				row = table.NewRow();
				row[0] = i;
				row[1] = 0;
				row[2] = 0;
				row[3] = 0;
				row[4] = 0;
				row[5] = 0;
				table.Rows.Add(row);
			}

            int x;
			for (current = query.dateStart; current <= query.dateEnd; current = current.AddDays(1))
			{
				//load up the day
				activity.Load(current);

				day = current.Day - 1;

				hits = 0;
				pageviews = 0;
				sessions = 0;
				bytes = 0;
				rawbytes = 0;

				for (x = 0; x < 24; x++)
				{
					sessions += activity.record.HourlySessions[day, x];
					pageviews += activity.record.HourlyPageViews[day, x];
					hits += activity.record.HourlyHits[day, x];
					bytes += activity.record.HourlyBandwidth[day, x];
					rawbytes += activity.record.HourlyRawBandwidth[day, x];
				}

				// Counted once per visited day, before that day's sums are added to its row.
				numdays[(int)current.DayOfWeek] += 1;

				row = table.Rows[(int)current.DayOfWeek];
				row[1] = (long)row[1] + hits;
				row[2] = (long)row[2] + pageviews;
				row[3] = (long)row[3] + sessions;
				row[4] = (double)row[4] + MathFunctions.BytesToKBytes(bytes);
				row[5] = (double)row[5] + MathFunctions.BytesToKBytes(rawbytes);
			}

			// Averaging pass over the seven rows after all days are summed.
			for (i = 0; i < 7; i++)
			{
				// Weekdays with no visited day keep their zero totals, and no division by zero
				// happens.
				if (numdays[i] != 0)
				{
					row = table.Rows[i];
					// Count columns use integer division and truncate: 10 hits over 3 Mondays
					// gives 3.
					row[1] = (long)row[1] / numdays[i];
					row[2] = (long)row[2] / numdays[i];
					row[3] = (long)row[3] / numdays[i];
					// Bandwidth averages are rounded to one decimal place: 7 over 3 days gives
					// 2.3.
					row[4] = Math.Round(((double)row[4] / numdays[i]), 1);
					row[5] = Math.Round(((double)row[5] / numdays[i]), 1);
				}
			}
			ret.TableData = table;

			// The footer is built from the averaged rows, not from the raw sums.
			CommonQueryFunctions f = new CommonQueryFunctions();
			foreach (DataRow outrow in table.Rows)
			{
				f.AddDataToSummaries((long)outrow[3], (long)outrow[2], (long)outrow[1], (double)outrow[4], 0);
			}

			ret.FooterData = f.FinalizeAndRetrieveTable();
		}
		/// <summary>
		/// Weekday averages function
		/// </summary>
		/// <param name="query">Query to process</param>
		/// <param name="ret">QueryDataReturn object</param>
		public static void fWeekdayAverages_Spider(StatsQuery query, ref QueryDataReturn ret)
		{
			// Spider-loader version of fWeekdayAverages.
			ActivityStatsItem_Spider activity = new ActivityStatsItem_Spider(query.details);


			DateTime current;
			DataTable table;
			DataRow row;

			int day;
			long hits;
			long pageviews;
			long sessions;
			long bytes;
			long rawbytes;
			// Per-weekday day counters used as divisors.
			int[] numdays = new int[7];
			Array.Clear(numdays, 0, 7);

			table = new DataTable("results");
			table.Columns.Add("WeekDayInt", typeof(System.Int32));
			table.Columns.Add("Hits", typeof(System.Int64));
			table.Columns.Add("Views", typeof(System.Int64));
			table.Columns.Add("Visits", typeof(System.Int64));
			table.Columns.Add("Bandwidth", typeof(double));
			table.Columns.Add("RawBandwidth", typeof(double));

            int i;
			for (i = 0; i < 7; i++)
			{
				row = table.NewRow();
				row[0] = i;
				row[1] = 0;
				row[2] = 0;
				row[3] = 0;
				row[4] = 0;
				row[5] = 0;
				table.Rows.Add(row);
			}

            int x;
			for (current = query.dateStart; current <= query.dateEnd; current = current.AddDays(1))
			{
				//load up the day
				activity.Load(current);

				day = current.Day - 1;

				hits = 0;
				pageviews = 0;
				sessions = 0;
				bytes = 0;
				rawbytes = 0;

				for (x = 0; x < 24; x++)
				{
					sessions += activity.record.HourlySessions[day, x];
					pageviews += activity.record.HourlyPageViews[day, x];
					hits += activity.record.HourlyHits[day, x];
					bytes += activity.record.HourlyBandwidth[day, x];
					rawbytes += activity.record.HourlyRawBandwidth[day, x];
				}

				// Counts the day under its weekday.
				numdays[(int)current.DayOfWeek] += 1;

				row = table.Rows[(int)current.DayOfWeek];
				row[1] = (long)row[1] + hits;
				row[2] = (long)row[2] + pageviews;
				row[3] = (long)row[3] + sessions;
				row[4] = (double)row[4] + MathFunctions.BytesToKBytes(bytes);
				row[5] = (double)row[5] + MathFunctions.BytesToKBytes(rawbytes);
			}

			for (i = 0; i < 7; i++)
			{
				// Skips weekdays with no days, leaving them at zero.
				if (numdays[i] != 0)
				{
					row = table.Rows[i];
					// Truncating integer averages for the count columns.
					row[1] = (long)row[1] / numdays[i];
					row[2] = (long)row[2] / numdays[i];
					row[3] = (long)row[3] / numdays[i];
					// One-decimal rounding for the bandwidth averages.
					row[4] = Math.Round(((double)row[4] / numdays[i]), 1);
					row[5] = Math.Round(((double)row[5] / numdays[i]), 1);
				}
			}
			ret.TableData = table;

			// Footer from the averaged weekday rows.
			CommonQueryFunctions f = new CommonQueryFunctions();
			foreach (DataRow outrow in table.Rows)
			{
				f.AddDataToSummaries((long)outrow[3], (long)outrow[2], (long)outrow[1], (double)outrow[4], 0);
			}

			ret.FooterData = f.FinalizeAndRetrieveTable();
		}
		#endregion

		#region fDailyTotals
		/// <summary>
		/// Daily totals function
		/// </summary>
		/// <param name="query">Query to process</param>
		/// <param name="ret">QueryDataReturn object</param>
		public static void fDailyTotals(StatsQuery query, ref QueryDataReturn ret)
		{
			// One row per day of the exact range, keyed by that date's midnight file time.
			ActivityStatsItem activity = new ActivityStatsItem(query.details);

			DataTable table = new DataTable("results");
			table.Columns.Add("Day", typeof(System.Int64));
			table.Columns.Add("Hits", typeof(System.Int64));
			table.Columns.Add("Views", typeof(System.Int64));
			table.Columns.Add("Visits", typeof(System.Int64));
			table.Columns.Add("Bandwidth", typeof(double));
			table.Columns.Add("RawBandwidth", typeof(double));

			DataRow row;
			DateTime current;
			int day;
			long hits;
			long pageviews;
			long sessions;
			long bytes;
			long rawbytes;
            int i;
			// current carries dateStart's time of day, so when that time is later than dateEnd's,
			// the final calendar day is not visited.
			for (current = query.dateStart; current <= query.dateEnd; current = current.AddDays(1))
			{
				//load up the day
				activity.Load(current);

				day = current.Day - 1;

				hits = 0;
				pageviews = 0;
				sessions = 0;
				bytes = 0;
				rawbytes = 0;

				for (i = 0; i < 24; i++)
				{
					sessions += activity.record.HourlySessions[day, i];
					pageviews += activity.record.HourlyPageViews[day, i];
					hits += activity.record.HourlyHits[day, i];
					bytes += activity.record.HourlyBandwidth[day, i];
					rawbytes += activity.record.HourlyRawBandwidth[day, i];

				}

				row = table.NewRow();
				// Rebuilding the date from its parts drops the time carried from dateStart.
				row[0] = new DateTime(current.Year, current.Month, current.Day).ToFileTimeUtc();
				row[1] = hits;
				row[2] = pageviews;
				row[3] = sessions;
				// Each day's bandwidth is converted on its own.
				row[4] = MathFunctions.BytesToKBytes(bytes);
				row[5] = MathFunctions.BytesToKBytes(rawbytes);

				table.Rows.Add(row);

			}

			ret.TableData = table;
			// One footer entry per day row.
			CommonQueryFunctions f = new CommonQueryFunctions();
			foreach (DataRow outrow in table.Rows)
			{
				f.AddDataToSummaries((long)outrow[3], (long)outrow[2], (long)outrow[1], (double)outrow[4], 0);
			}

			ret.FooterData = f.FinalizeAndRetrieveTable();
		}
		/// <summary>
		/// Daily totals function
		/// </summary>
		/// <param name="query">Query to process</param>
		/// <param name="ret">QueryDataReturn object</param>
		public static void fDailyTotals_Spider(StatsQuery query, ref QueryDataReturn ret)
		{
			// Spider-loader version of fDailyTotals.
			ActivityStatsItem_Spider activity = new ActivityStatsItem_Spider(query.details);

			DataTable table = new DataTable("results");
			table.Columns.Add("Day", typeof(System.Int64));
			table.Columns.Add("Hits", typeof(System.Int64));
			table.Columns.Add("Views", typeof(System.Int64));
			table.Columns.Add("Visits", typeof(System.Int64));
			table.Columns.Add("Bandwidth", typeof(double));
			table.Columns.Add("RawBandwidth", typeof(double));

			DataRow row;
			DateTime current;
			int day;
			long hits;
			long pageviews;
			long sessions;
			long bytes;
			long rawbytes;
            int i;
			// Same exact-range day walk as fDailyTotals.
			for (current = query.dateStart; current <= query.dateEnd; current = current.AddDays(1))
			{
				//load up the day
				activity.Load(current);

				day = current.Day - 1;

				hits = 0;
				pageviews = 0;
				sessions = 0;
				bytes = 0;
				rawbytes = 0;

				for (i = 0; i < 24; i++)
				{
					sessions += activity.record.HourlySessions[day, i];
					pageviews += activity.record.HourlyPageViews[day, i];
					hits += activity.record.HourlyHits[day, i];
					bytes += activity.record.HourlyBandwidth[day, i];
					rawbytes += activity.record.HourlyRawBandwidth[day, i];

				}

				row = table.NewRow();
				// Key is the day at midnight.
				row[0] = new DateTime(current.Year, current.Month, current.Day).ToFileTimeUtc();
				row[1] = hits;
				row[2] = pageviews;
				row[3] = sessions;
				row[4] = MathFunctions.BytesToKBytes(bytes);
				row[5] = MathFunctions.BytesToKBytes(rawbytes);

				table.Rows.Add(row);

			}

			ret.TableData = table;
			// Footer from each day row.
			CommonQueryFunctions f = new CommonQueryFunctions();
			foreach (DataRow outrow in table.Rows)
			{
				f.AddDataToSummaries((long)outrow[3], (long)outrow[2], (long)outrow[1], (double)outrow[4], 0);
			}

			ret.FooterData = f.FinalizeAndRetrieveTable();
		}
		#endregion

		#region fHourlyTotals
		/// <summary>
		/// Hourly totals function
		/// </summary>
		/// <param name="query">Query to process</param>
		/// <param name="ret">QueryDataReturn object</param>
		public static void fHourlyTotals(StatsQuery query, ref QueryDataReturn ret)
		{
			// Sums each hour of the day across every day in the range into 24 rows, hours 0 to 23.
			ActivityStatsItem activity = new ActivityStatsItem(query.details);

			DataTable table = new DataTable("results");
			table.Columns.Add("Hour", typeof(System.Int64));
			table.Columns.Add("Hits", typeof(System.Int64));
			table.Columns.Add("Views", typeof(System.Int64));
			table.Columns.Add("Visits", typeof(System.Int64));
			table.Columns.Add("Bandwidth", typeof(double));
			table.Columns.Add("RawBandwidth", typeof(double));

			DataRow row;
			DateTime current;
			int day;
            int j;
			// The 24 rows are created first, and row index equals the hour, which the accumulation
			// loop relies on.
			for (j = 0; j < 24; j++)
			{
				row = table.NewRow();
				// Every row uses the same calendar date with hour j, so only the hour differs
				// between the keys.
				row[0] = new DateTime(2000, 1, 1, j, 0, 0).ToFileTimeUtc();
				row[1] = 0;
				row[2] = 0;
				row[3] = 0;
				row[4] = 0;
				row[5] = 0;
				table.Rows.Add(row);
			}
            int i;
			for (current = query.dateStart; current <= query.dateEnd; current = current.AddDays(1))
			{
				//load up the day
				activity.Load(current);

				day = current.Day - 1;

				// Add to our combined table.
				for (i = 0; i < 24; i++)
				{
					// Row i receives hour i of the loaded day, adding up one hour across all days.
					table.Rows[i][1] = (long)table.Rows[i][1] + activity.record.HourlyHits[day, i];
					table.Rows[i][2] = (long)table.Rows[i][2] + activity.record.HourlyPageViews[day, i];
					table.Rows[i][3] = (long)table.Rows[i][3] + activity.record.HourlySessions[day, i];
					// Bandwidth accumulates in bytes in the double column. Conversion happens once
					// after all days, unlike the per-day conversion of the daily, weekly and
					// monthly handlers.
					table.Rows[i][4] = (double)table.Rows[i][4] + activity.record.HourlyBandwidth[day, i];
					table.Rows[i][5] = (double)table.Rows[i][5] + activity.record.HourlyRawBandwidth[day, i];
				}
			}
			//Convert to KB
			for (i = 0; i < 24; i++)
			{
				// Converts each hour's summed bandwidth; the next loop does the same for raw
				// bandwidth.
				table.Rows[i][4] = MathFunctions.BytesToKBytes((double)table.Rows[i][4]);
			}
			for (i = 0; i < 24; i++)
			{
				table.Rows[i][5] = MathFunctions.BytesToKBytes((double)table.Rows[i][5]);
			}
			ret.TableData = table;
			// Footer from the 24 hour rows.
			CommonQueryFunctions f = new CommonQueryFunctions();
			foreach (DataRow outrow in table.Rows)
			{
				f.AddDataToSummaries((long)outrow[3], (long)outrow[2], (long)outrow[1], (double)outrow[4], 0);
			}

			ret.FooterData = f.FinalizeAndRetrieveTable();
		}
		/// <summary>
		/// Hourly totals function
		/// </summary>
		/// <param name="query">Query to process</param>
		/// <param name="ret">QueryDataReturn object</param>
		public static void fHourlyTotals_Spider(StatsQuery query, ref QueryDataReturn ret)
		{
			// Spider-loader version of fHourlyTotals.
			ActivityStatsItem_Spider activity = new ActivityStatsItem_Spider(query.details);

			DataTable table = new DataTable("results");
			table.Columns.Add("Hour", typeof(System.Int64));
			table.Columns.Add("Hits", typeof(System.Int64));
			table.Columns.Add("Views", typeof(System.Int64));
			table.Columns.Add("Visits", typeof(System.Int64));
			table.Columns.Add("Bandwidth", typeof(double));
			table.Columns.Add("RawBandwidth", typeof(double));

			DataRow row;
			DateTime current;
			int day;
            int j;
			// Row index equals hour.
			for (j = 0; j < 24; j++)
			{
				row = table.NewRow();
				row[0] = new DateTime(2000, 1, 1, j, 0, 0).ToFileTimeUtc();
				row[1] = 0;
				row[2] = 0;
				row[3] = 0;
				row[4] = 0;
				row[5] = 0;
				table.Rows.Add(row);
			}
            int i;
			for (current = query.dateStart; current <= query.dateEnd; current = current.AddDays(1))
			{
				//load up the day
				activity.Load(current);

				day = current.Day - 1;

				// Add to our combined table.
				for (i = 0; i < 24; i++)
				{
					// Adds hour i of each day into row i, with bandwidth still in bytes.
					table.Rows[i][1] = (long)table.Rows[i][1] + activity.record.HourlyHits[day, i];
					table.Rows[i][2] = (long)table.Rows[i][2] + activity.record.HourlyPageViews[day, i];
					table.Rows[i][3] = (long)table.Rows[i][3] + activity.record.HourlySessions[day, i];
					table.Rows[i][4] = (double)table.Rows[i][4] + activity.record.HourlyBandwidth[day, i];
					table.Rows[i][5] = (double)table.Rows[i][5] + activity.record.HourlyRawBandwidth[day, i];
				}
			}
			//Convert to KB
			for (i = 0; i < 24; i++)
			{
				// Converts the summed bandwidth once per hour row.
				table.Rows[i][4] = MathFunctions.BytesToKBytes((double)table.Rows[i][4]);
			}
			for (i = 0; i < 24; i++)
			{
				table.Rows[i][5] = MathFunctions.BytesToKBytes((double)table.Rows[i][5]);
			}
			ret.TableData = table;
			// Footer from the 24 hour rows.
			CommonQueryFunctions f = new CommonQueryFunctions();
			foreach (DataRow outrow in table.Rows)
			{
				f.AddDataToSummaries((long)outrow[3], (long)outrow[2], (long)outrow[1], (double)outrow[4], 0);
			}

			ret.FooterData = f.FinalizeAndRetrieveTable();
		}
		#endregion

		#region fHourlyAverages
		/// <summary>
		/// Hourly averages function
		/// </summary>
		/// <param name="query">Query to process</param>
		/// <param name="ret">QueryDataReturn object</param>
		public static void fHourlyAverages(StatsQuery query, ref QueryDataReturn ret)
		{
			// Like fHourlyTotals, but each hour's sums are divided by the number of days visited.
			ActivityStatsItem activity = new ActivityStatsItem(query.details);

			DataTable table;
			DataRow row;
			DateTime current;
			int day;
			// Counts every visited day whether or not it had traffic, so every hour is divided by
			// the same count.
			int numdays = 0;

			table = new DataTable("results");
			table.Columns.Add("Hour", typeof(System.Int64));
			table.Columns.Add("Hits", typeof(System.Int64));
			table.Columns.Add("Views", typeof(System.Int64));
			table.Columns.Add("Visits", typeof(System.Int64));
			table.Columns.Add("Bandwidth", typeof(double));
			table.Columns.Add("RawBandwidth", typeof(double));

            int i;
			for (i = 0; i < 24; i++)
			{
				row = table.NewRow();
				row[0] = new DateTime(2000, 1, 1, i, 0, 0).ToFileTimeUtc();
				row[1] = 0;
				row[2] = 0;
				row[3] = 0;
				row[4] = 0;
				row[5] = 0;
				table.Rows.Add(row);
			}
            int j;
			for (current = query.dateStart; current <= query.dateEnd; current = current.AddDays(1))
			{
				//load up the day
				activity.Load(current);

				day = current.Day - 1;

				// Add to our combined table.
				for (j = 0; j < 24; j++)
				{
					table.Rows[j][1] = (long)table.Rows[j][1] + activity.record.HourlyHits[day, j];
					table.Rows[j][2] = (long)table.Rows[j][2] + activity.record.HourlyPageViews[day, j];
					table.Rows[j][3] = (long)table.Rows[j][3] + activity.record.HourlySessions[day, j];
					table.Rows[j][4] = (double)table.Rows[j][4] + activity.record.HourlyBandwidth[day, j];
					table.Rows[j][5] = (double)table.Rows[j][5] + activity.record.HourlyRawBandwidth[day, j];
				}

				// One increment per loaded day.
				numdays++;
			}
			// For each hour row, averages first and then converts bandwidth.
			for (i = 0; i < 24; i++)
			{
				// Get averages.
				if (numdays > 0)
				{
					// Integer division truncates: 50 hits at hour 9 over 4 days gives 12.
					table.Rows[i][1] = (long)table.Rows[i][1] / numdays;
					table.Rows[i][2] = (long)table.Rows[i][2] / numdays;
					table.Rows[i][3] = (long)table.Rows[i][3] / numdays;
					// Bandwidth is averaged in bytes before conversion, with no rounding, unlike
					// fWeekdayAverages.
					table.Rows[i][4] = (double)table.Rows[i][4] / numdays;
					table.Rows[i][5] = (double)table.Rows[i][5] / numdays;
				}
				//Convert to KB
				table.Rows[i][4] = MathFunctions.BytesToKBytes((double)table.Rows[i][4]);
				// Conversion runs even when numdays is 0, on values that are still zero.
				table.Rows[i][5] = MathFunctions.BytesToKBytes((double)table.Rows[i][5]);
			}
			ret.TableData = table;

			// Footer from the averaged hour rows.
			CommonQueryFunctions f = new CommonQueryFunctions();
			foreach (DataRow outrow in table.Rows)
			{
				f.AddDataToSummaries((long)outrow[3], (long)outrow[2], (long)outrow[1], (double)outrow[4], 0);
			}

			ret.FooterData = f.FinalizeAndRetrieveTable();
		}
		/// <summary>
		/// Hourly averages function
		/// </summary>
		/// <param name="query">Query to process</param>
		/// <param name="ret">QueryDataReturn object</param>
		public static void fHourlyAverages_Spider(StatsQuery query, ref QueryDataReturn ret)
		{
			// Spider-loader version of fHourlyAverages.
			ActivityStatsItem_Spider activity = new ActivityStatsItem_Spider(query.details);

			DataTable table;
			DataRow row;
			DateTime current;
			int day;
			// Divisor shared by all 24 hours.
			int numdays = 0;

			table = new DataTable("results");
			table.Columns.Add("Hour", typeof(System.Int64));
			table.Columns.Add("Hits", typeof(System.Int64));
			table.Columns.Add("Views", typeof(System.Int64));
			table.Columns.Add("Visits", typeof(System.Int64));
			table.Columns.Add("Bandwidth", typeof(double));
			table.Columns.Add("RawBandwidth", typeof(double));

            int i;
			for (i = 0; i < 24; i++)
			{
				row = table.NewRow();
				row[0] = new DateTime(2000, 1, 1, i, 0, 0).ToFileTimeUtc();
				row[1] = 0;
				row[2] = 0;
				row[3] = 0;
				row[4] = 0;
				row[5] = 0;
				table.Rows.Add(row);
			}
            int j;
			for (current = query.dateStart; current <= query.dateEnd; current = current.AddDays(1))
			{
				//load up the day
				activity.Load(current);

				day = current.Day - 1;

				// Add to our combined table.
				for (j = 0; j < 24; j++)
				{
					table.Rows[j][1] = (long)table.Rows[j][1] + activity.record.HourlyHits[day, j];
					table.Rows[j][2] = (long)table.Rows[j][2] + activity.record.HourlyPageViews[day, j];
					table.Rows[j][3] = (long)table.Rows[j][3] + activity.record.HourlySessions[day, j];
					table.Rows[j][4] = (double)table.Rows[j][4] + activity.record.HourlyBandwidth[day, j];
					table.Rows[j][5] = (double)table.Rows[j][5] + activity.record.HourlyRawBandwidth[day, j];
				}

				// Counts each visited day.
				numdays++;
			}
			for (i = 0; i < 24; i++)
			{
				// Get averages.
				if (numdays > 0)
				{
					// Truncating integer averages for the counts.
					table.Rows[i][1] = (long)table.Rows[i][1] / numdays;
					table.Rows[i][2] = (long)table.Rows[i][2] / numdays;
					table.Rows[i][3] = (long)table.Rows[i][3] / numdays;
					// Bandwidth averaged in bytes, then converted below.
					table.Rows[i][4] = (double)table.Rows[i][4] / numdays;
					table.Rows[i][5] = (double)table.Rows[i][5] / numdays;
				}
				//Convert to KB
				table.Rows[i][4] = MathFunctions.BytesToKBytes((double)table.Rows[i][4]);
				// Raw bandwidth is converted after averaging.
				table.Rows[i][5] = MathFunctions.BytesToKBytes((double)table.Rows[i][5]);
			}
			ret.TableData = table;

			// Footer from the averaged hour rows.
			CommonQueryFunctions f = new CommonQueryFunctions();
			foreach (DataRow outrow in table.Rows)
			{
				f.AddDataToSummaries((long)outrow[3], (long)outrow[2], (long)outrow[1], (double)outrow[4], 0);
			}

			ret.FooterData = f.FinalizeAndRetrieveTable();
		}
		#endregion

		#region ActivityTable
		/// <summary>
		/// Activity table function
		/// </summary>
		/// <param name="query">Query to process</param>
		/// <param name="ret">QueryDataReturn object</param>
		public static void ActivityTable(StatsQuery query, ref QueryDataReturn ret)
		{
			// One row per hour of every day in the range, with no summing across days;
			// ret.FooterData is not set here.
			ActivityStatsItem activity = new ActivityStatsItem(query.details);

			DataTable table = new DataTable("results");
			table.Columns.Add("DayAndHour", typeof(System.Int64));
			table.Columns.Add("Hits", typeof(System.Int64));
			table.Columns.Add("Views", typeof(System.Int64));
			table.Columns.Add("Visits", typeof(System.Int64));
			table.Columns.Add("Bandwidth", typeof(double));
			table.Columns.Add("RawBandwidth", typeof(double));

			DateTime current;

			// A 7-day range gives 7 × 24 = 168 rows in date-then-hour order.
			for (current = query.dateStart; current <= query.dateEnd; current = current.AddDays(1))
			{
				//load up the day
				activity.Load(current);

				DataRow row;

				int day = current.Day - 1;
				for (int hour = 0; hour < 24; hour++)
				{
					row = table.NewRow();
					// The key is built from current's date parts plus the hour, so dateStart's
					// time of day does not shift it.
					row[0] = new DateTime(current.Year, current.Month, current.Day, hour, 0, 0).ToFileTimeUtc();
					row[1] = activity.record.HourlyHits[day, hour];
					row[2] = activity.record.HourlyPageViews[day, hour];
					row[3] = activity.record.HourlySessions[day, hour];
					// Each hourly byte value is converted on its own.
					row[4] = MathFunctions.BytesToKBytes(activity.record.HourlyBandwidth[day, hour]);
					row[5] = MathFunctions.BytesToKBytes(activity.record.HourlyRawBandwidth[day, hour]);
					table.Rows.Add(row);
				}
			}

			ret.TableData = table;
		}
		#endregion

		#region calculateActivityTotals
		/// <summary>
		/// Calculates activity totals
		/// </summary>
		/// <param name="details">Site being processed</param>
		/// <param name="dateStart">Date start</param>
		/// <param name="dateEnd">Date end</param>
		/// <param name="row">DataRow to use</param>
		public static void calculateActivityTotals(SiteSettings details, DateTime dateStart, DateTime dateEnd, DataRow row)
		{
			// Sums all five hourly measures over the range into doubles and writes them into the
			// caller's row by column name; bandwidth stays in bytes.
			ActivityStatsItem activity = new ActivityStatsItem(details);
			DateTime current;

			int day;
			double Hits = 0;
			double Views = 0;
			double Visits = 0;
			double BandwidthBytes = 0;
			double RawBandwidthBytes = 0;

			// Any exception from a day's load or array read ends the whole loop, and the totals
			// gathered so far are kept. A failure on the third day of ten keeps the first two days
			// plus any of the third day's hours summed before the throw.
			try
			{
				for (current = dateStart; current <= dateEnd; current = current.AddDays(1))
				{
					//load up the day
					activity.Load(current);

					day = current.Day - 1;

					for (int h = 0; h < 24; h++)
					{
						Hits += activity.record.HourlyHits[day, h];
						Views += activity.record.HourlyPageViews[day, h];
						Visits += activity.record.HourlySessions[day, h];
						BandwidthBytes += activity.record.HourlyBandwidth[day, h];
						RawBandwidthBytes += activity.record.HourlyRawBandwidth[day, h];
					}
				}
			}
			catch (Exception)
			{
				//Keep going.  Just swallow.  Probably a date we are missing/can't load.
			}

			// Written after the try, so the row always gets values, all zero if the first day
			// failed or the range is empty.
			row["Hits"] = Hits;
			row["Views"] = Views;
			row["Visits"] = Visits;
			row["BandwidthBytes"] = BandwidthBytes;
			row["RawBandwidthBytes"] = RawBandwidthBytes;
		}
		#endregion

		#region calculateTotalBandwidth
		/// <summary>
		/// Calculates total bandwidth
		/// </summary>
		/// <param name="details">Site being processed</param>
		/// <param name="dateStart">Date start</param>
		/// <param name="dateEnd">Date end</param>
		/// <returns>Total bandwidth</returns>
		public static double calculateTotalBandwidth(SiteSettings details, DateTime dateStart, DateTime dateEnd)
		{
			// Sums HourlyBandwidth over the range into a long and converts the total once at the
			// end.
			ActivityStatsItem activity = new ActivityStatsItem(details);
			DateTime current;

			int day;
			long bandwidth = 0;

			// A failing day stops the loop, and only the bytes summed up to that point are
			// returned.
			try
			{
				for (current = dateStart; current <= dateEnd; current = current.AddDays(1))
				{
					//load up the day
					activity.Load(current);

					day = current.Day - 1;
					for (int h = 0; h < 24; h++)
						bandwidth += activity.record.HourlyBandwidth[day, h];
				}
			}
			catch (Exception)
			{
				//Keep going.  Just swallow.  Probably a date we are missing/can't load.
			}

			// Returns the converted total of zero bytes when the range is empty or the first load
			// fails.
			return MathFunctions.BytesToKBytes(bandwidth);
		}
		#endregion

		#region calculateTotalRawBandwidth
		/// <summary>
		/// Calculates total raw bandwidth
		/// </summary>
		/// <param name="details">Site being processed</param>
		/// <param name="dateStart">Date start</param>
		/// <param name="dateEnd">Date end</param>
		/// <returns>Total raw bandwidth</returns>
		public static double calculateTotalRawBandwidth(SiteSettings details, DateTime dateStart, DateTime dateEnd)
		{
			// Same as calculateTotalBandwidth but reads HourlyRawBandwidth.
			ActivityStatsItem activity = new ActivityStatsItem(details);
			DateTime current;

			int day;
			long bandwidth = 0;

			// As above, a failure keeps the partial sum and skips the remaining days.
			try
			{
				for (current = dateStart; current <= dateEnd; current = current.AddDays(1))
				{
					//load up the day
					activity.Load(current);

					day = current.Day - 1;
					for (int h = 0; h < 24; h++)
						bandwidth += activity.record.HourlyRawBandwidth[day, h];
				}
			}
			catch (Exception)
			{
				//Keep going.  Just swallow.  Probably a date we are missing/can't load.
			}

			// Converts the summed raw bytes once at the end.
			return MathFunctions.BytesToKBytes(bandwidth);
		}
		#endregion
	}
}
