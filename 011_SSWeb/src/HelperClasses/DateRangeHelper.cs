/*
 * Turns named reporting periods such as TODAY, LASTWEEK or LASTQUARTER into start and end
 * DateTimes. FromNamedPeriod works from the server's local current date and returns a DateRange
 * whose end is the last millisecond of the period. GetDatesFromDateRange works from a day the
 * caller gives and returns whole-second bounds through out parameters, ending at 23:59:59. Both
 * match names case-insensitively, start weeks on Sunday, and have different fallbacks for unknown
 * names.
 */
using System;
using RalveLia.Config;

namespace SSWeb.HelperClasses
{
    public class DateRangeHelper
    {
        /// <summary>
        /// Inclusive bounds: End is the period's final instant, not the start of the next period.
        /// </summary>
        public class DateRange
        {
            public DateTime Start { get; set; }
            public DateTime End { get; set; }
        }

        /// <summary>
        /// Builds the range for a period name relative to today. A null name throws from
        /// ToUpperInvariant.
        /// </summary>
        public static DateRange FromNamedPeriod(string parameter)
        {
            DateTime startDate = new DateTime();
            DateTime endDate = new DateTime();
            // Quarter start dates of the current UTC year, used by QUARTERTODATE and LASTQUARTER.
            DateTime[] quarters = new[] { new DateTime(DateTime.UtcNow.Year, 1, 1), new DateTime(DateTime.UtcNow.Year, 4, 1), new DateTime(DateTime.UtcNow.Year, 7, 1), new DateTime(DateTime.UtcNow.Year, 10, 1) };
            DateTime currentDate = DateTime.Now.Date;
            switch (parameter.ToUpperInvariant())
            {
                case "TODAY":
                    startDate = currentDate;
                    // One millisecond before tomorrow's midnight, so the end takes in the whole of
                    // today.
                    endDate = currentDate.Date.AddDays(1).AddMilliseconds(-1);
                    break;
                case "YESTERDAY":
                    startDate = currentDate.AddDays(-1);
                    endDate = currentDate.Date.AddMilliseconds(-1);
                    break;
                case "LAST7DAYS":
                    // Seven days including today: six days back plus today. LAST30DAYS counts 29
                    // back in the same way.
                    startDate = currentDate.AddDays(-6);
                    endDate = currentDate.AddDays(1).AddMilliseconds(-1);
                    break;
                case "LAST30DAYS":
                    startDate = currentDate.AddDays(-29);
                    endDate = currentDate.AddDays(1).AddMilliseconds(-1);
                    break;
                case "WEEKTODATE":
                    startDate = DateTime.Today;
                    // Steps back one day at a time to the latest Sunday, which is today when today
                    // is a Sunday.
                    while (startDate.DayOfWeek != DayOfWeek.Sunday)
                    {
                        startDate = startDate.AddDays(-1);
                    }
                    endDate = currentDate.AddDays(1).AddMilliseconds(-1);
                    break;
                case "MONTHTODATE":
                    startDate = currentDate;
                    startDate = new DateTime(startDate.Year, startDate.Month, 1);
                    endDate = currentDate.Date.AddDays(1).AddMilliseconds(-1);
                    break;
                case "QUARTERTODATE":
                    // The loop runs in ascending order, so the last quarter start not after today
                    // wins; in August that is July 1.
                    for (int i = 0; i < quarters.Length; i++)
                    {
                        if (currentDate >= quarters[i])
                        {
                            startDate = quarters[i];
                        }
                    }
                    endDate = currentDate.Date.AddDays(1).AddMilliseconds(-1);
                    break;
                case "YEARTODATE":
                    startDate = currentDate;
                    startDate = new DateTime(startDate.Year, 1, 1);
                    endDate = currentDate.Date.AddDays(1).AddMilliseconds(-1);
                    break;
                case "LASTWEEK":
                    startDate = currentDate;
                    endDate = currentDate.Date.AddDays(1).AddMilliseconds(-1);
                    // On a Sunday the end moves back to Saturday night. On any other day it walks
                    // back to the latest Sunday and then one more day. On a Wednesday this gives
                    // the previous Saturday's last millisecond as the end and the Sunday before it
                    // as the start, which is the full Sunday-to-Saturday week before the current
                    // one.
                    if (endDate.DayOfWeek == DayOfWeek.Sunday)
                        endDate = endDate.AddDays(-1);
                    else
                    {
                        while (endDate.DayOfWeek != DayOfWeek.Sunday)
                        {
                            endDate = endDate.AddDays(-1);
                        }
                        endDate = endDate.AddDays(-1);
                    }
                    startDate = endDate.Date;
                    while (startDate.DayOfWeek != DayOfWeek.Sunday) // Start day is Sunday 12am
                    {
                        startDate = startDate.AddDays(-1);
                    }
                    break;
                case "LASTMONTH":
                    startDate = currentDate;
                    endDate = currentDate.AddDays(1).AddMilliseconds(-1);
                    if (startDate.Month == 1) // January to December of last year
                        startDate = new DateTime(startDate.Year - 1, 12, 1);
                    else
                        startDate = new DateTime(startDate.Year, startDate.Month - 1, 1);
                    // The end is the last millisecond of the month's last day.
                    endDate = new DateTime(startDate.Year, startDate.Month, DateTime.DaysInMonth(startDate.Year, startDate.Month)).AddDays(1).AddMilliseconds(-1);
                    break;
                case "LASTQUARTER":
                    // Each quarter start not after today overwrites the result, so the last match
                    // decides. In May, i=1 gives January 1 to the millisecond before April 1. In
                    // the first quarter only i=0 matches and takes the first branch, giving
                    // October 1 of last year through the end of December, so quarters[i - 1] is
                    // never read with i at 0.
                    for (int i = 0; i < quarters.Length; i++)
                    {
                        if (currentDate >= quarters[i])
                        {
                            if (quarters[i].Month < 4 && quarters.Length >= 4) // We are in the beginning of the year, need to go back to the previous year
                            {
                                startDate = new DateTime(quarters[3].Year - 1, quarters[3].Month, quarters[3].Day);
                            }
                            else
                            {
                                startDate = quarters[i - 1];
                            }
                            endDate = quarters[i].AddMilliseconds(-1);
                        }
                    }
                    break;
                case "LASTYEAR":
                    startDate = currentDate;
                    endDate = currentDate.AddMilliseconds(-1);
                    startDate = new DateTime(startDate.Year - 1, 1, 1);
                    // The end is the last millisecond of December 31.
                    endDate = new DateTime(startDate.Year, 12, 31).AddDays(1).AddMilliseconds(-1);
                    break;
                default:
                    // Unknown names fall back to the seven days before today, ending at the last
                    // millisecond of yesterday.
                    startDate = currentDate.AddDays(-7);
                    endDate = currentDate.AddMilliseconds(-1);
                    break;
            }
            return new DateRange {Start = startDate, End = endDate};
        }

        /// <summary>
        /// Fills dateStart and dateEnd for a period relative to dateOrigin, to the whole second,
        /// and drops dateOrigin's time of day. TODAY and any unknown name leave the origin's own
        /// day, 00:00:00 to 23:59:59.
        /// </summary>
        public static void GetDatesFromDateRange(string dateRangeStr, DateTime dateOrigin, out DateTime dateStart, out DateTime dateEnd)
        {
            dateStart = new DateTime(dateOrigin.Year, dateOrigin.Month, dateOrigin.Day, 0, 0, 0);
            dateEnd = new DateTime(dateOrigin.Year, dateOrigin.Month, dateOrigin.Day, 23, 59, 59);

            switch (dateRangeStr.ToUpperInvariant())
            {
                case "TODAY":
                    break;
                case "YESTERDAY":
                    dateStart = dateStart.AddDays(-1);
                    dateEnd = dateEnd.AddDays(-1);
                    break;
                case "LAST7DAYS":
                    // Only the start moves. The end stays at the origin day's 23:59:59, so the
                    // origin day is part of the range.
                    dateStart = dateStart.AddDays(-6);

                    break;
                case "LAST30DAYS":
                    dateStart = dateStart.AddDays(-29);
                    break;
                case "WEEKTODATE":
                    while (dateStart.DayOfWeek != DayOfWeek.Sunday)
                    {
                        dateStart = dateStart.AddDays(-1);
                    }

                    break;
                case "MONTHTODATE":
                    dateStart = new DateTime(dateOrigin.Year, dateOrigin.Month, 1, 0, 0, 0);
                    break;
                case "QUARTERTODATE":
                    // Walks back month by month to the quarter's first month. AddMonths may clamp
                    // the day, but the day is reset to 1 right after.
                    while (dateStart.Month != 1 && dateStart.Month != 4 && dateStart.Month != 7 && dateStart.Month != 10) // Not Jan, Apr, Jul, or Oct
                    {
                        dateStart = dateStart.AddMonths(-1);
                    }
                    dateStart = new DateTime(dateStart.Year, dateStart.Month, 1, 0, 0, 0);
                    break;
                case "YEARTODATE":
                    dateStart = new DateTime(dateOrigin.Year, 1, 1, 0, 0, 0);
                    break;
                case "LASTWEEK":
                    // Going back seven days lands in the previous week, so the Sunday found starts
                    // that week. From a Wednesday origin this gives the Sunday to Saturday before
                    // the origin's week; from a Sunday origin, the week that ends the day before.
                    dateStart = dateStart.AddDays(-7);
                    while (dateStart.DayOfWeek != DayOfWeek.Sunday)
                    {
                        dateStart = dateStart.AddDays(-1);
                    }
                    dateEnd = new DateTime(dateStart.Year, dateStart.Month, dateStart.Day, 23, 59, 59);
                    dateEnd = dateEnd.AddDays(6);                    
                    break;
                case "LASTMONTH":
                    // From a March 31 origin, AddMonths gives February's last day, and subtracting
                    // Day-1 moves to February 1. The end is one month later minus one second,
                    // which is February's last day at 23:59:59.
                    dateStart = dateStart.AddMonths(-1);
                    dateStart = dateStart.AddDays(-(dateStart.Day - 1));
                    dateEnd = dateStart.AddMonths(1);
                    dateEnd = dateEnd.AddSeconds(-1);
                    break;
                case "LASTQUARTER":
                    // Three months back lands in the previous quarter, and the loop then walks to
                    // that quarter's first month. From May 15 this gives January 1 to March 31
                    // 23:59:59.
                    dateStart = dateStart.AddMonths(-3);
                    while (dateStart.Month != 1 && dateStart.Month != 4 && dateStart.Month != 7 && dateStart.Month != 10) // Not Jan, Apr, Jul, or Oct
                    {
                        dateStart = dateStart.AddMonths(-1);
                    }
                    dateStart = new DateTime(dateStart.Year, dateStart.Month, 1, 0, 0, 0);
                    dateEnd = dateStart.AddMonths(3);
                    dateEnd = dateEnd.AddSeconds(-1);
                    break;
                case "LASTYEAR":
                    // The calendar year before the origin's, January 1 00:00:00 to December 31
                    // 23:59:59.
                    dateStart = new DateTime(dateStart.Year - 1, 1, 1, 0, 0, 0);
                    dateEnd = dateStart.AddYears(1);
                    dateEnd = dateEnd.AddSeconds(-1);
                    break;
            }
        }
    }
}
