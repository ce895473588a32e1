/*
 * Runs a named query function for a QueryTask and stores its rows. GoFunction counts itself in
 * TaskManager.RunningQueries and calls RunFunction. Whether it succeeds or fails, it then marks
 * the task finished and starts a five-minute expiry timer. RunFunction maps the name, in any case,
 * together with GroupBy, to one or two table functions. Select runs each one over whole days, and
 * Rows turns every result row into a QueryResultRow by column name.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Threading;
using EvbeDex.Common;
using Newtonsoft.Json;
using RalveLia.Config.Remoting.POCO;
using SStatSvc.Control;
using SStatSvc.Utility;

namespace SStatSvc.Communication
{
	/// <summary>
	/// The query functions ("/Activity/Totals") of IQuery: each runs one or two stats queries
	/// ("select * from fXxx(site, start, stop, rows)") and gives their rows as QueryResultRows.
	/// </summary>
	public partial class QueryTask
	{
		/// <summary>
		/// The function name and inputs are read by GoFunction, which leaves its outcome in
		/// functionResult.
		/// </summary>
		public string functionName;
		public QueryFunctionInputs inputs;
		public QueryResult functionResult;

		/// <summary>
		/// Range functions take MaxRows; grouped functions take GroupBy instead.
		/// </summary>
		private static readonly string[] RangeInputs = { "SiteID", "DateStart", "DateStop", "MaxRows", "UseSpiderDataset" };
		private static readonly string[] GroupedInputs = { "SiteID", "DateStart", "DateStop", "GroupBy", "UseSpiderDataset" };

		/// <summary>
		/// Keys match in any case, as RunFunction lowercases the name. A listed name also needs a
		/// case in RunFunction, or RunFunction throws.
		/// </summary>
		public static readonly Dictionary<string, string[]> Functions = new Dictionary<string, string[]>(StringComparer.OrdinalIgnoreCase)
		{
			{ "/Activity/Totals", GroupedInputs },
			{ "/Activity/ActivityAllSites_Total", new string[] { "DateStart", "DateStop" } },
			{ "/Visitors/ReturnVisitRatio", GroupedInputs },
			{ "/Urls/Files", RangeInputs },
		};

		/// <summary>
		/// Runs the function on this task's thread; functionResult holds the rows when finished.
		/// </summary>
		public void GoFunction()
		{
			try
			{
				// The increment comes before the work and the decrement is in finally, so the
				// count stays balanced when the query throws.
				Interlocked.Increment(ref TaskManager.RunningQueries);
				functionResult = new QueryResult { Completed = true, TableData = RunFunction(functionName, inputs, this) };
				TaskStatus.CurrentAction = "Done";
			}
			catch (Exception ex)
			{
				Log.Trace("Query function error: " + functionName + " " + JsonConvert.SerializeObject(inputs), 99);
				Log.Trace(ex);
				// On failure Completed is still true but TableData is left unset. The error goes
				// only to the log, together with the function name and its inputs as JSON.
				functionResult = new QueryResult { Completed = true };
				TaskStatus.CurrentAction = "Aborted";
			}
			finally
			{
				TaskStatus.PercentComplete = 100;
				finished = true;
				Interlocked.Decrement(ref TaskManager.RunningQueries);
				// The timer fires once, since AutoReset is false, after 300000 ms (five minutes),
				// matching dtExpires.
				dtExpires = DateTime.Now.AddMinutes(5);
				expireTimer = new System.Timers.Timer();
				expireTimer.AutoReset = false;
				expireTimer.Elapsed += new System.Timers.ElapsedEventHandler(expireTimer_Elapsed);
				expireTimer.Interval = 300000;
				expireTimer.Start();
			}
		}

		public static List<QueryResultRow> RunFunction(string name, QueryFunctionInputs inputs, QueryTask task)
		{
			// For example, UseSpiderDataset with ByDay reads fDailyTotals_Spider. The grand-total
			// and visitor functions take no suffix.
			string spider = inputs.UseSpiderDataset ? "_Spider" : "";
			switch (name.ToLowerInvariant())
			{
				case "/activity/totals":
					switch (inputs.GroupBy)
					{
						case QueryGroupOptions.ByHour: return Rows(Select("fHourlyTotals" + spider, inputs, 0, task));
						case QueryGroupOptions.ByDay: return Rows(Select("fDailyTotals" + spider, inputs, 0, task));
						case QueryGroupOptions.ByWeek: return Rows(Select("fWeeklyTotals" + spider, inputs, 0, task));
						case QueryGroupOptions.ByWeekday: return Rows(Select("fWeekdayTotals" + spider, inputs, 0, task));
						case QueryGroupOptions.ByMonth:
						// ByQuarter reads the monthly totals as well.
						case QueryGroupOptions.ByQuarter: return Rows(Select("fMonthlyTotals" + spider, inputs, 0, task));
						// Any other GroupBy gives a single grand-total query for the site.
						default: return Rows(Select("fActivityGrandTotalForSite", inputs, 0, task));
					}
				case "/activity/activityallsites_total":
					return Rows(Select("fActivityGrandTotalForAllSites", inputs, 0, task));
				case "/visitors/returnvisitratio":
					{
						// Only ByMonth reads monthly figures; every other grouping reads daily
						// ones.
						string period = inputs.GroupBy == QueryGroupOptions.ByMonth ? "ByMonth" : "ByDay";
						List<QueryResultRow> rows = Rows(Select("fUniqueVisitors" + period, inputs, 0, task));
						List<QueryResultRow> newRows = Rows(Select("fNewVisitors" + period, inputs, 0, task));
						// Rows are paired by position, not by date. For example, 120 visitors and
						// 45 new visitors at the same index give 75 ReturnVisits; a missing
						// new-visitor row counts as 0.
						for (int i = 0; i < rows.Count; i++)
						{
							rows[i].UniqueVisits = rows[i].Visitors;
							rows[i].NewVisits = i < newRows.Count ? newRows[i].Visitors : 0;
							rows[i].ReturnVisits = rows[i].UniqueVisits - rows[i].NewVisits;
						}
						return rows;
					}
				case "/urls/files":
					// Only this function passes MaxRows; the others pass 0.
					return Rows(Select("fTopFiles" + spider, inputs, inputs.MaxRows, task));
			}
			// Reached only for names that no case above matches.
			throw new ArgumentException("Unknown query function: " + name);
		}

		private static DataTable Select(string function, QueryFunctionInputs inputs, int rows, QueryTask task)
		{
			// The range runs from midnight of DateStart to 23:59:59 of DateStop, so a start and
			// stop on the same day cover that whole day.
			string text = string.Format("select * from {0}({1}, '{2}', '{3}', {4})", function, inputs.SiteID,
				DateTimeHelper.ToString(inputs.DateStart.Date), DateTimeHelper.ToString(inputs.DateStop.Date.AddDays(1).AddSeconds(-1)), rows);
			return SStatSvc.SQL.QueryTable.ExecuteQuery(SStatSvc.SQL.SQLQuery.Parse(text), task).TableData;
		}

		/// <summary>
		/// Fills each row from the columns it has: the first text column is the Name, "Date" or "Day"
		/// (file times) the Date, "Bandwidth" (KB) and "BandwidthBytes" the BandwidthBytes.
		/// </summary>
		private static List<QueryResultRow> Rows(DataTable dt)
		{
			List<QueryResultRow> rows = new List<QueryResultRow>();
			// A null table gives an empty list.
			if (dt == null)
				return rows;
			foreach (DataRow dr in dt.Rows)
			{
				QueryResultRow row = new QueryResultRow();
				foreach (DataColumn dc in dt.Columns)
				{
					object v = dr[dc];
					// Null columns are skipped, leaving that field at its default.
					if (v == DBNull.Value)
						continue;
					switch (dc.ColumnName.ToLowerInvariant())
					{
						case "id": case "siteid": row.ID = Convert.ToInt32(v); break;
						// The value may be a DateTime or a file time number, which is read as UTC.
						case "date": case "day": row.Date = v is DateTime ? (DateTime)v : DateTime.FromFileTimeUtc(Convert.ToInt64(v)); break;
						case "hits": row.Hits = Convert.ToInt64(v); break;
						case "views": row.Views = Convert.ToInt64(v); break;
						case "visits": row.Visits = Convert.ToInt64(v); break;
						case "visitors": row.Visitors = Convert.ToInt64(v); break;
						// Kilobytes times 1024, rounded, so 1.5 gives 1536 bytes. When a table has
						// both bandwidth columns, the one later in column order wins.
						case "bandwidth": row.BandwidthBytes = (long)Math.Round(Convert.ToDouble(v) * 1024); break;
						case "rawbandwidth": row.RawBandwidthBytes = (long)Math.Round(Convert.ToDouble(v) * 1024); break;
						case "bandwidthbytes": row.BandwidthBytes = Convert.ToInt64(v); break;
						case "rawbandwidthbytes": row.RawBandwidthBytes = Convert.ToInt64(v); break;
						default:
							// Only the first string column that no case above matches becomes the
							// Name; later ones are ignored.
							if (row.Name == null && dc.DataType == typeof(string))
								row.Name = (string)v;
							break;
					}
				}
				rows.Add(row);
			}
			return rows;
		}
	}
}
