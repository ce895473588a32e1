using System;
using EvbeDex.Common.Utilities.TimeZone;

namespace RalveLia.Config {
	/// <summary>
	/// Date ranges of saved reports. The lower case names are those of older saved reports and
	/// mean the same as their Pascal case twins.
	/// </summary>
	public enum ReportRequestDateRangeOption {
		Today,
		Yesterday,
		WeekToDate,
		LastWeek,
		Last7Days,
		MonthToDate,
		LastMonth,
		Last30Days,
		QuarterToDate,
		LastQuarter,
		Last90Days,
		YearToDate,
		LastYear,
		Last365Days,
		Daily,
		Weekly,
		Monthly,
		Custom,
		today,
		yesterday,
		weektodate,
		lastweek,
		last7days,
		monthtodate,
		lastmonth,
		last30days,
		quartertodate,
		lastquarter,
		yeartodate,
		lastyear
	}

	/// <summary>
	/// What a saved report shows: the report item, dates, filters and display options.
	/// </summary>
	[Serializable]
	public class ReportRequest {
		public string guid=Guid.NewGuid().ToString("N");
		/// <summary>
		/// "reportitem", "interactive" or "favorite".
		/// </summary>
		public string reportType="reportitem";
		public string reportId="";
		public string friendlyName="";
		public ReportRequestDateRangeOption dateRangeType=ReportRequestDateRangeOption.Last30Days;
		public string filterSetGuid="";
		public string spiderFilter="";
		public string sortBy="";
		public string groupBy="";
		public int rowCount=10;
		public bool useReportItemDefaults=true;
		public string chartType="";
		public string chartValue1="";
		public string chartValue2="";
		public string interactiveFilePath="";
		public string seoCollectionGuid="";
		public int seoCompetitorId;
		public int seoKeywordId;
		public int seoSearchEngineId;

		public static void GetDateRange(ReportRequestDateRangeOption range, int timeZoneIndex, ref DateTime startDate, ref DateTime stopDate) {
			GetDateRange(range, timeZoneIndex, false, ref startDate, ref stopDate);
		}

		public static void GetDateRange(ReportRequestDateRangeOption range, int timeZoneIndex, out DateTime startDate, out DateTime stopDate, bool completedDaysOnly) {
			startDate=stopDate=DateTime.MinValue;
			GetDateRange(range, timeZoneIndex, completedDaysOnly, ref startDate, ref stopDate);
		}

		/// <summary>
		/// First and last day of the range, counted from today in the site's time zone, or from
		/// yesterday when only completed days count (e-mailed reports). Weeks start on Sunday.
		/// Custom leaves the dates as they are.
		/// </summary>
		public static void GetDateRange(ReportRequestDateRangeOption range, int timeZoneIndex, bool completedDaysOnly, ref DateTime startDate, ref DateTime stopDate) {
			DateTime today=TimeZoneImporter.GetValidTimeZone(timeZoneIndex, true).ConvertFromUtc(DateTime.UtcNow).Date;
			if(completedDaysOnly) {
				today=today.AddDays(-1);
			}
			DateTime week=today.AddDays(-(int)today.DayOfWeek);
			DateTime month=new DateTime(today.Year, today.Month, 1);
			DateTime quarter=new DateTime(today.Year, (today.Month-1)/3*3+1, 1);
			DateTime year=new DateTime(today.Year, 1, 1);
			switch(range.ToString().ToLowerInvariant()) {
				case "today": startDate=stopDate=today; break;
				case "yesterday":
				case "daily": startDate=stopDate=today.AddDays(-1); break;
				case "weektodate": startDate=week; stopDate=today; break;
				case "lastweek":
				case "weekly": startDate=week.AddDays(-7); stopDate=week.AddDays(-1); break;
				case "last7days": startDate=today.AddDays(-6); stopDate=today; break;
				case "monthtodate": startDate=month; stopDate=today; break;
				case "lastmonth":
				case "monthly": startDate=month.AddMonths(-1); stopDate=month.AddDays(-1); break;
				case "last30days": startDate=today.AddDays(-29); stopDate=today; break;
				case "quartertodate": startDate=quarter; stopDate=today; break;
				case "lastquarter": startDate=quarter.AddMonths(-3); stopDate=quarter.AddDays(-1); break;
				case "last90days": startDate=today.AddDays(-89); stopDate=today; break;
				case "yeartodate": startDate=year; stopDate=today; break;
				case "lastyear": startDate=year.AddYears(-1); stopDate=year.AddDays(-1); break;
				case "last365days": startDate=today.AddDays(-364); stopDate=today; break;
			}
		}
	}

	[Serializable]
	public class CustomReportRequest : ReportRequest {
		public int order;
		public string favoriteReportGuid="";
		public string dataMiningQuery="";
	}

	[Serializable]
	public class FavoriteReportRequest : ReportRequest {
	}
}
