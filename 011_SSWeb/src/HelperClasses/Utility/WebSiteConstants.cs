using EvbeDex.Web;

namespace SSWeb.HelperClasses.Utility
{
    public static class WebSiteConstants
    {
        /// <summary>
        /// App_Data\\Temp (this is an Allowable directory for our webserver to use)
        /// </summary>
        public static string PhysicalChartImagesPathNS
		{
			// Assumes PhysicalAppPath ends with a separator, since the path is concatenated
			// directly.
			get { return System.IO.Path.Combine(WebPath.PhysicalAppPath, "App_Data", "Temp"); }
		}

		/// <summary>
		/// App_Data\\Temp + "\\"
		/// </summary>
		public static string PhysicalChartImagesPath
		{
			// Same folder with a trailing backslash, for callers that append file names.
			get { return PhysicalChartImagesPathNS + @"\"; }
		}

        public static string PhysicalTempPathNS
        {
            // Currently resolves to the same folder as the chart images.
            get { return System.IO.Path.Combine(WebPath.PhysicalAppPath, "App_Data", "Temp"); }
        }
    }
}
