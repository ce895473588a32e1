using System;
using System.Web;
using EvbeDex.Common;

namespace SSWeb.HelperClasses.GridData.Sites
{
    /// <summary>
    /// The meta data object for the site grid views
    /// </summary>
    public class SiteMetaData : MetaDataBase
    {
        /// <summary>
        /// The server ID this instance of the MetaData should display sites for
        /// </summary>
        public int SelectedServer { get; set; }

        /// <summary>
        /// A method for getting the "order by" portion of an SQL search
        /// </summary>
        /// <returns>The order by portion of the SQL search</returns>
        public override string GetSortString()
        {
            if (SortField.IsNullOrEmpty())
                SortField = "Default";

            if (SortOrder.IsNullOrEmpty())
                SortOrder = "ASC";

            // Only DESC, ignoring case and surrounding spaces, sorts descending; any other value
            // is ASC.
            string direction = string.Equals(SortOrder.Trim(), "DESC", StringComparison.OrdinalIgnoreCase) ? "DESC" : "ASC";

            switch (SortField.ToLowerInvariant())
            {
                case "name":
                    return string.Format("Name {0}", direction);
                case "servername":
                    return string.Format("ServerName {0}", direction);
                case "currentstate":
                    return string.Format("CurrentState {0}", direction);
                // Unknown fields, including the "Default" set above, sort by SiteID.
                default:
                    return string.Format("SiteID {0}", direction);
            }
        }

        /// <summary>
        /// A method for saving the meta data to the current user's session
        /// </summary>
        /// <param name="md">The meta data object to save</param>
        public override void Save(MetaDataBase md)
        {
            // The argument is stored, not this instance, under a key shared by all site grids in
            // the session.
            HttpContext.Current.Session["SiteMetaData"] = md;
        }

        /// <summary>
        /// A method to retrieve the site metadata from the current users session
        /// </summary>
        /// <returns>The meta data object for the sites grid data report</returns>
        public static SiteMetaData GetLocalInstance()
        {
            var o = HttpContext.Current.Session["SiteMetaData"];

            if (o == null)
            {
                // A new instance leaves SelectedServer at 0 and stores it immediately, so later
                // requests find it in the session.
                var md = new SiteMetaData
                {
                    SearchQuery = ""
                };

                HttpContext.Current.Session["SiteMetaData"] = md;

                return md;
            }

            return o as SiteMetaData;
        }
        /// <summary>
        /// A method for removing the site meta data from the current user's session
        /// </summary>
        /// <param name="context">The current http context</param>
        public static void RemoveLocalInstance(HttpContext context)
        {
            // The context argument is not used; the current request's session is cleared instead.
            HttpContext.Current.Session["SiteMetaData"] = null;
        }
    }
}
