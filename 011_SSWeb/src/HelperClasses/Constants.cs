using EvbeDex.Web;

namespace SSWeb.HelperClasses
{
    public static class Constants
    {
        /// <summary>
        /// Both chart images and temp files resolve to the same App_Data/Temp folder under the
        /// application root.
        /// </summary>
        public static string PhysicalChartImagesPathNS => System.IO.Path.Combine(WebPath.PhysicalAppPath, "App_Data", "Temp");

        /// <summary>
        /// Same folder with a trailing separator, for building file paths by concatenation.
        /// </summary>
        public static string PhysicalChartImagesPath => PhysicalChartImagesPathNS + System.IO.Path.DirectorySeparatorChar;

        public static string PhysicalTempPathNS => System.IO.Path.Combine(WebPath.PhysicalAppPath, "App_Data", "Temp");
        public const string VersionUpdateUrl = "http://updates.vendor.example/stats/SSVersions.xml";
    }
}
