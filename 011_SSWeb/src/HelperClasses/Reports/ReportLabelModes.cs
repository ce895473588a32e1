using System;
using System.Linq;
using System.Resources;

namespace SSWeb.HelperClasses.Reports
{
    /// <summary>
    /// The mode(s) for the label display
    /// </summary>
    public enum ReportLabelModes
    {
        /// <summary>
        /// Defaults to index labels
        /// </summary>
        Index,
        /// <summary>
        /// Add all of the label values together from the chart
        /// </summary>
        Value,
        /// <summary>
        /// Pulls the index labels and parses them as a date
        /// </summary>
        Date,
        /// <summary>
        /// Pulls the index labels and parses them as a day of the week
        /// </summary>
        DayOfWeek,
        /// <summary>
        /// Used for response codes
        /// </summary>
        ResponseCodes,
        /// <summary>
        /// Used for site tuning issue types
        /// </summary>
        SiteTuningIssueTypes,
        /// <summary>
        /// Used for site tuning issue priority
        /// </summary>
        SiteTuningIssuePriorities
    }
}
