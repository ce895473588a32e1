/*
 * Carries one report request's settings, time zone index, report type and request identifier;
 * Clear resets every field to its empty default, and the constructor runs it.
 */
using System.Web;

namespace SSWeb.HelperClasses.Reports
{
    public class ReportRequestInfo
    {
        public ReportSettings TheReportSettings;
        public int TimeZoneIndex = 0;
        /// <summary>
        /// Starts as an empty array rather than null, and Clear keeps it that way, so callers can
        /// loop over it without a null check.
        /// </summary>
        public ReportSettings[] MultiReportSettings = new ReportSettings[0];
        public ReportTypes ReportType = ReportTypes.Unknown;
        public string RequestGuid = "";

        public ReportRequestInfo() { Clear(); }

        public void Clear()
        {
            TheReportSettings = null;
            RequestGuid = "";
            ReportType = ReportTypes.Unknown;
            MultiReportSettings = new ReportSettings[0];
            TimeZoneIndex = 0;
        }
    }
}
