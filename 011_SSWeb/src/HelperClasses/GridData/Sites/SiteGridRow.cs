using EvbeDex.Web;

namespace SSWeb.HelperClasses.GridData.Sites
{
    /// <summary>
    /// A grid view row for the RalveLia sites grid view
    /// </summary>
    public class SiteGridRow
    {
        /// <summary>
        /// Creates a new SiteGridRow
        /// </summary>
        public SiteGridRow()
        {
            Name = "";
            ServerName = "";
            CurrentState = "";
        }

        /// <summary>
        /// The ID of the site
        /// </summary>
        public int SiteID { get; set; }
        /// <summary>
        /// The name of the site
        /// </summary>
        public string Name { get; set; }
        /// <summary>
        /// The name of the server the site is on
        /// </summary>
        public string ServerName { get; set; }
        /// <summary>
        /// The ID of the server the site is on
        /// </summary>
        public int ServerID { get; set; }
        /// <summary>
        /// The state of the site (e.g. Running/Pending)
        /// </summary>
        public string CurrentState { get; set; }

        /// <summary>
        /// The edit url of the site
        /// </summary>
        public string EditURL
        {
            get
            {
                // The link is built from the application's virtual path so that it works under any
                // mount point.
                return WebPath.VirtualAppPath + "Admin/frmSite.aspx?SiteID=" + SiteID;
            }
        }
    }
}
