using System;
using System.Linq;
using System.Web;

namespace SSWeb.HelperClasses.GridData.CustomReports
{
    /// <summary>
    /// This class derives from the MetaDataBase they represent the current state of the recent reports.
    /// </summary>
    public class CustomReportMetaData : MetaDataBase
    {
        /// <summary>
        /// Gets the sort string for the custom report grid.
        /// </summary>
        public override string GetSortString()
        {
            // Missing sort field or order fall back to sorting by name ascending, and the defaults
            // are written back to this instance.
            if (SortField.IsNullOrEmpty())
                SortField = "Default";

            if (SortOrder.IsNullOrEmpty())
                SortOrder = "ASC";

            string sort;
            // Field matching ignores case; any unknown field sorts by name. SortOrder is appended
            // unchanged.
            switch (SortField.ToLowerInvariant())
            {
                case "default":
                    sort = "Name " + SortOrder;
                    break;
                case "customreportid":
                    sort = "CustomReportID " + SortOrder;
                    break;
                default:
                    sort = "Name " + SortOrder;
                    break;
            }
            return sort;
        }

        /// <summary>
        /// Saves the current state into the local session.
        /// </summary>
        /// <param name="md">The meta data to store.</param>
        public override void Save(MetaDataBase md)
        {
            // Stores the given instance rather than this one, under the same session key that
            // GetLocalInstance reads.
            HttpContext.Current.Session["CustomReportMetaData"] = md;
        }

        /// <summary>
        /// Gets an instance of the custom report meta data for the current session.
        /// </summary>
        /// <returns></returns>
        public static CustomReportMetaData GetLocalInstance()
        {
            // Creates and stores a fresh instance with an empty search query when the session has
            // none, so callers never get null from that case.
            object e = HttpContext.Current.Session["CustomReportMetaData"];
            if (e == null)
            {
                var x = new CustomReportMetaData();
                x.SearchQuery = "";
                HttpContext.Current.Session["CustomReportMetaData"] = x;
                return x;
            }
            // An object of another type under this key comes back as null.
            return e as CustomReportMetaData;
        }

        /// <summary>
        /// Removes the current session instance of the custom report meta data.
        /// </summary>
        /// <param name="context"></param>
        public static void RemoveLocalInstance(HttpContext context)
        {
            // Clears the current request's session entry; the context argument is not used.
            HttpContext.Current.Session["CustomReportMetaData"] = null;
        }
    }
}
