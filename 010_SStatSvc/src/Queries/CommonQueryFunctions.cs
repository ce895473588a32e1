/*
 * Turns query result tables into sorted, filtered, limited tables while building a summary table
 * of totals, minimum, maximum, averages and excluded rows. SortAndLimitDataTable sorts rows by the
 * query's order clause and feeds every row's metrics into a CommonQueryFunctions instance's
 * totals, min and max. It copies rows that pass the wildcard exclusion filters, up to the top
 * count. Rows past the top count go to the "other" row, and excluded rows go to the "filter" row.
 * FinalizeAndRetrieveTable fills the averages afterwards, so it is called once all rows have been
 * added. HashtableToDataTable builds an input table from daily total records.
 */
using System;
using System.Collections;
using System.Data;
using System.Globalization;
using EvbeDex.Common.Text;
using EvbeDex.Common;
using SStatSvc.Communication;
using SStatSvc.LogFiles.Smarter;
using SStatSvc.Queries;
using SStatSvc.Stats;
namespace SStatSvc.Queries
{
	#region CommonQueryFunctions Class
	public class CommonQueryFunctions
	{
		/// <summary>
		/// These indexes must match the column order added in the constructor.
		/// </summary>
		private const int INDEX_ID = 0;
		private const int INDEX_ITEMS = 1;
		private const int INDEX_VISITS = 2;
		private const int INDEX_VIEWS = 3;
		private const int INDEX_HITS = 4;
		private const int INDEX_BANDWIDTH = 5;
		private const int INDEX_TOTALBANDWIDTH = 6;
		private DataTable SummaryTable;
		private DataRow rowOthers, rowFiltered, rowMin, rowMax, rowAverages, rowTotals;

		public CommonQueryFunctions()
		{
			SummaryTable = new DataTable();
			SummaryTable.Columns.Add("id");
			SummaryTable.Columns.Add("items", typeof(long));
			SummaryTable.Columns.Add("visits", typeof(long));
			SummaryTable.Columns.Add("views", typeof(long));
			SummaryTable.Columns.Add("hits", typeof(long));
			SummaryTable.Columns.Add("bandwidth", typeof(double));
			SummaryTable.Columns.Add("totalbandwidth", typeof(double));

			// Creates the six summary rows, each added to SummaryTable in this order and zeroed by
			// InitRow.
			rowOthers = InitRow("other");
			rowFiltered = InitRow("filter");
			rowMin = InitRow("min");
			rowMax = InitRow("max");
			rowAverages = InitRow("average");
			rowTotals = InitRow("total");
		}

		/// <summary>
		/// The long averages use integer division: totals of 10 visits over 3 items give 3. With
		/// zero items, every average except the count stays 0.
		/// </summary>
		public DataTable FinalizeAndRetrieveTable()
		{
			long items = (long)rowTotals[INDEX_ITEMS];
			rowAverages[INDEX_ITEMS] = items;
			if(items > 0)
			{
				rowAverages[INDEX_VISITS] = (long)rowTotals[INDEX_VISITS] / items;
				rowAverages[INDEX_VIEWS] = (long)rowTotals[INDEX_VIEWS] / items;
				rowAverages[INDEX_HITS] = (long)rowTotals[INDEX_HITS] / items;
				rowAverages[INDEX_BANDWIDTH] = (double)rowTotals[INDEX_BANDWIDTH] / items;
				rowAverages[INDEX_TOTALBANDWIDTH] = (double)rowTotals[INDEX_TOTALBANDWIDTH] / items;
			}

			return SummaryTable;
		}
		
		/// <summary>
		/// The first call, while the item count is still 0, seeds both min and max with the given
		/// values. Later calls then compare against those values.
		/// </summary>
		public void AddDataToSummaries(long visits, long views, long hits, double bandwidth, double totalbandwidth)
		{
			long items = (long)rowTotals[INDEX_ITEMS];
			if(items == 0)
			{
				rowMin[INDEX_VISITS] = visits;
				rowMin[INDEX_VIEWS] = views;
				rowMin[INDEX_HITS] = hits;
				rowMin[INDEX_BANDWIDTH] = bandwidth;
				rowMin[INDEX_TOTALBANDWIDTH] = totalbandwidth;

				rowMax[INDEX_VISITS] = visits;
				rowMax[INDEX_VIEWS] = views;
				rowMax[INDEX_HITS] = hits;
				rowMax[INDEX_BANDWIDTH] = bandwidth;
				rowMax[INDEX_TOTALBANDWIDTH] = totalbandwidth;
			}

			rowTotals[INDEX_ITEMS] = (long)rowTotals[INDEX_ITEMS] + 1;
			rowTotals[INDEX_VISITS] = (long)rowTotals[INDEX_VISITS] + visits;
			rowTotals[INDEX_VIEWS] = (long)rowTotals[INDEX_VIEWS] + views;
			rowTotals[INDEX_HITS] = (long)rowTotals[INDEX_HITS] + hits;
			rowTotals[INDEX_BANDWIDTH] = (double)rowTotals[INDEX_BANDWIDTH] + bandwidth;
			rowTotals[INDEX_TOTALBANDWIDTH] = (double)rowTotals[INDEX_TOTALBANDWIDTH] + totalbandwidth;

			if(visits < (long)rowMin[INDEX_VISITS])
				rowMin[INDEX_VISITS] = visits;
			else if(visits > (long)rowMax[INDEX_VISITS])
				rowMax[INDEX_VISITS] = visits;

			if(views < (long)rowMin[INDEX_VIEWS])
				rowMin[INDEX_VIEWS] = views;
			else if(views > (long)rowMax[INDEX_VIEWS])
				rowMax[INDEX_VIEWS] = views;

			if(hits < (long)rowMin[INDEX_HITS])
				rowMin[INDEX_HITS] = hits;
			else if(hits > (long)rowMax[INDEX_HITS])
				rowMax[INDEX_HITS] = hits;

			if(bandwidth < (double)rowMin[INDEX_BANDWIDTH])
				rowMin[INDEX_BANDWIDTH] = bandwidth;
			else if(bandwidth > (double)rowMax[INDEX_BANDWIDTH])
				rowMax[INDEX_BANDWIDTH] = bandwidth;

			if(totalbandwidth < (double)rowMin[INDEX_TOTALBANDWIDTH])
				rowMin[INDEX_TOTALBANDWIDTH] = totalbandwidth;
			else if(totalbandwidth > (double)rowMax[INDEX_TOTALBANDWIDTH])
				rowMax[INDEX_TOTALBANDWIDTH] = totalbandwidth;

			
		}

		private void AddDataToFilteredRow(long visits, long views, long hits, double bandwidth, double totalbandwidth)
		{
			rowFiltered[INDEX_ITEMS] = (long)rowFiltered[INDEX_ITEMS] + 1;
			rowFiltered[INDEX_VISITS] = (long)rowFiltered[INDEX_VISITS] + visits;
			rowFiltered[INDEX_VIEWS] = (long)rowFiltered[INDEX_VIEWS] + views;
			rowFiltered[INDEX_HITS] = (long)rowFiltered[INDEX_HITS] + hits;
			rowFiltered[INDEX_BANDWIDTH] = (double)rowFiltered[INDEX_BANDWIDTH] + bandwidth;
			rowFiltered[INDEX_TOTALBANDWIDTH] = (double)rowFiltered[INDEX_TOTALBANDWIDTH] + totalbandwidth;
		}

		/// <summary>
		/// Adds count to the item total, rather than 1, so that several items can be folded in at
		/// once.
		/// </summary>
		private void AddDataToOtherRow(long visits, long views, long hits, double bandwidth, double totalbandwidth, long count)
		{
			rowOthers[INDEX_ITEMS] = (long)rowOthers[INDEX_ITEMS] + count;
			rowOthers[INDEX_VISITS] = (long)rowOthers[INDEX_VISITS] + visits;
			rowOthers[INDEX_VIEWS] = (long)rowOthers[INDEX_VIEWS] + views;
			rowOthers[INDEX_HITS] = (long)rowOthers[INDEX_HITS] + hits;
			rowOthers[INDEX_BANDWIDTH] = (double)rowOthers[INDEX_BANDWIDTH] + bandwidth;
			rowOthers[INDEX_TOTALBANDWIDTH] = (double)rowOthers[INDEX_TOTALBANDWIDTH] + totalbandwidth;
		}

		public static String GetSpiderFilter(StatsQuery query)
		{
			String text = query.qi.GetVariable("SpiderFilter");
			// A missing variable is treated as an empty filter. The result is always trimmed.
			if(text == null)
			{
				text = "";
			}
			return text.Trim();
		}

		public static DataTable SortAndLimitDataTable(DataTable dt, CommonQueryFunctions funcs, StatsQuery query)
		{
			bool visits, views, hits, bandwidth, totalbandwidth = false;
			visits = false;
			views = false;
			hits = false;
			bandwidth = false;
			totalbandwidth = false;
            // Sorting is applied through DefaultView, and rows are then read through the view so
            // that they come out in the query's order.
            dt.DefaultView.Sort = query.qi.orderByClause;

			if (query.topCount == 0 || query.topCount == -1)
			{
				// Zero and -1 both mean no limit and are replaced by 200000. This value is written
				// back into the query object.
				query.topCount = 200000;
			}

			// Create resulting datatable
            DataTable dtResults = new DataTable("results");
			foreach(DataColumn c in dt.Columns)
			{
				string columname = c.ColumnName.ToLower(CultureInfo.InvariantCulture);
				// Column names are matched case-insensitively. A metric whose column is absent
				// contributes 0 to every summary.
				switch(columname)
				{
					case "visits":
						visits = true;
						break;
					case "views":
						views = true;
						break;
					case "hits":
						hits = true;
						break;
					case "bandwidth":
						bandwidth = true;
						break;
					case "totalbandwidth":
						totalbandwidth = true;
						break;
				}
                dtResults.Columns.Add(c.ColumnName, c.DataType);
			}

			// Build filter list
            String[] Filters = query.qi.GetVariable("Filters").Split('\n');
			for(int i=0; i<Filters.Length; i++)
			{
				Filters[i] = Filters[i].Trim();
			}
			ArrayList FilterObjects = new ArrayList(Filters.Length);			
			foreach(String f in Filters)
			{
				if(f != "")
				{
					WildCard_Stats w = new WildCard_Stats(f);
					FilterObjects.Add(w);
				}
			}

			// Build filterable columns list
			ArrayList filterableCols = new ArrayList();
			for (int c = 0; c < dt.Columns.Count; c++)
			{
				DataColumn col = dt.Columns[c];
				// Only string columns are tested against the filters.
				if (col.DataType == typeof(String))
				{
					filterableCols.Add(c);
				}
			}
			int[] filterableColumns = (int[])filterableCols.ToArray(typeof(int));

			// Build filters array
			WildCard_Stats[] wilds = (WildCard_Stats[])FilterObjects.ToArray(typeof(WildCard_Stats));
			int rowsMatched = 0;
			for(int i=0; i<dt.DefaultView.Count; i++)
			{
				DataRowView r = dt.DefaultView[i];
				long v, z, h;
				v = z = h = 0;
				double b, t;
				b = t = 0;

				if(visits)
					v = Convert.ToInt64(r["Visits"]);
				if(views)
					z = Convert.ToInt64(r["Views"]);
				if(hits)
					h = Convert.ToInt64(r["Hits"]);
				if(bandwidth)
					b = Convert.ToDouble(r["Bandwidth"]);
				if(totalbandwidth)
					t = Convert.ToDouble(r["TotalBandwidth"]);
				
				// always keep track of this stuff
				funcs.AddDataToSummaries(v, z, h, b, t);	

				// If the record passes the filters
				if(PassesFilter(r, wilds, filterableColumns))
				{
					// rowsMatched also counts rows past the limit. With a top count of 2 and 5
					// passing rows, the first 2 are copied and the other 3 go to the "other" row.
					if(rowsMatched >= query.topCount)
					{
						funcs.AddDataToOtherRow(v, z, h, b, t, 1);
					}
					else
					{
						DataRow row = dtResults.NewRow();
						for(int j=0; j<dt.Columns.Count; j++)
						{
							row[j] = r[j];
						}
						dtResults.Rows.Add(row);
					}
					rowsMatched++;
				}
				else
				{
					funcs.AddDataToFilteredRow(v, z, h, b, t);
				}
			}
			// The returned table holds only the copied rows. The input table keeps its rows and
			// its new sort.
			dt = dtResults;
			return dt;
		}

		/// <summary>
		/// A row fails as soon as any filter matches any string column. With no filters, every row
		/// passes.
		/// </summary>
		public static bool PassesFilter(DataRowView row2, WildCard_Stats[] FilterObjects, int[] filterableColumns)
		{
			foreach (int c in filterableColumns)
			{
				String text = row2[c].ToString();
				foreach(WildCard_Stats w in FilterObjects)
				{
					if(w.Match_Stats(ref text))
						return false;
				}
			}
			return true;
		}

		// Convert a hashtable to a datatable
		public static DataTable HashtableToDataTable(Hashtable ht, string keyFieldName)
		{
			DataTable dt = new DataTable("results");
			// Create a place to hold the converted data
			dt.Columns.Add(keyFieldName);
			dt.Columns.Add("Hits", typeof(long));
			dt.Columns.Add("Views", typeof(long));
			dt.Columns.Add("Visits", typeof(long));
			dt.Columns.Add("Bandwidth", typeof(double));

			// Convert each item              
			foreach (DictionaryEntry de in ht)
			{
				// Hashtable order is not defined, so rows come out unordered until they are
				// sorted.
				String fieldValue = de.Key.ToString();
				// Figure out what kind of data it is
				if (de.Value is DailyTotalStatsRecordBase)
				{
					DailyTotalStatsRecordBase dtsr = (DailyTotalStatsRecordBase)de.Value;
					DataRow row = dt.NewRow();
					row[0] = fieldValue;
					row[1] = dtsr.Hits;
					row[2] = dtsr.PageViews;
					// Sessions fill the Visits column and PageViews fill the Views column.
					// Bandwidth is converted from bytes to kilobytes.
					row[3] = dtsr.Sessions;
					row[4] = MathFunctions.BytesToKBytes(dtsr.Bandwidth);
					dt.Rows.Add(row);
				}
				else
				{
					// Any value of another type aborts the whole conversion.
					throw new Exception("HashtableToDataTable(): Must be a supported type");
				}
			}

			return dt;
		}

		/// <summary>
		/// Adds the row to SummaryTable immediately and zeroes every metric, so the later casts to
		/// long or double start from typed zeros.
		/// </summary>
		private DataRow InitRow(string id)
		{
			DataRow r = SummaryTable.NewRow();
			r[INDEX_ID] = id;
			r[INDEX_ITEMS] = 0L;
			r[INDEX_VISITS] = 0L;
			r[INDEX_VIEWS] = 0L;
			r[INDEX_HITS] = 0L;
			r[INDEX_BANDWIDTH] = 0d;
			r[INDEX_TOTALBANDWIDTH] = 0d;
			SummaryTable.Rows.Add(r);
			return r;
		}
	}
	#endregion
}
