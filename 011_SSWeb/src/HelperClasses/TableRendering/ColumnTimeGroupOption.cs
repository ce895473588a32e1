using System;
using System.Resources;

namespace SSWeb.HelperClasses.TableRendering
{
    /// <summary>
    /// Available options for time grouping
    /// </summary>
    public enum ColumnTimeGroupOption
    {
        HourOfDay,
        DayOfWeek,
        Daily,
        Weekly,
        Monthly,
        /// <summary>
        /// Pinned at 100 so options added after Monthly (4) keep sequential values without
        /// colliding.
        /// </summary>
        Unknown = 100
    }
}
