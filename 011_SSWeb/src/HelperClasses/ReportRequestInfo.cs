/*
 * Holds one report request: a single or multiple report settings, a request guid and a type. Clear
 * returns it to the field defaults.
 */
namespace SSWeb.HelperClasses
{
    public class ReportRequestInfo
    {
        public ReportSettings reportSettings;
        public string requestGuid = "";
        public ReportTypes type = ReportTypes.Unknown;
        public ReportSettings[] multiReportSettings = new ReportSettings[0];

        /// <summary>
        /// Resets the request to its empty state.
        /// </summary>
        public void Clear()
        {
            reportSettings = null;
            requestGuid = "";
            type = ReportTypes.Unknown;
            // Clear allocates a fresh empty array instead of keeping the old one.
            multiReportSettings = new ReportSettings[0];
        }
    }
}
