using System;
using System.Linq;
using System.Web;
using System.Web.UI;
using EvbeDex.HyperControls;
using EvbeDex.Web.Controls;
using SSWeb.HelperClasses;

namespace SSWeb.Client.Popups
{
    /// <summary>
    /// Summary description for frmSiteFileBrowser.
    /// </summary>
    public class frmSiteFileBrowser : CustomPage
    {
        protected ButtonBarIcon btnCancel;
        protected ButtonBarIcon btnOK;

        #region Controls on the form

        protected System.Web.UI.WebControls.TextBox txtPath;
        protected System.Web.UI.WebControls.HiddenField hfPath;
        protected System.Web.UI.WebControls.LinkButton lnkDir;
        protected HyperTreeView tvSiteBrowser;

        #endregion Controls on the form


        /// <summary>
        /// MinValue means the date has not been read from the query string yet.
        /// </summary>
        private DateTime _dateEnd = DateTime.MinValue;
        private DateTime _dateStart = DateTime.MinValue;

        #region Methods

        #region Initialization

        /// <summary>
        /// Wires up the event handlers
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            lnkDir.Click += lnkDir_Click;
            Load += Page_Load;


            base.OnInit(e);
        }

        #endregion Initialization

        private void lnkDir_Click(object sender, EventArgs e)
        {
            SetupTree(hfPath.Value);
        }

        /// <summary>
        /// Gets the start date from the query string, or seven days ago if it is missing or invalid
        /// </summary>
        private DateTime DateStart
        {
            get
            {
                try
                {
                    // Parsed again on every read, so DateStart never keeps a cached value.
                    _dateStart = DateTime.Parse(Request.QueryString["dtStart"]);
                }
                catch
                {
                    // A missing or unparsable dtStart falls back to seven days before the current
                    // UTC time.
                    _dateStart = DateTime.UtcNow.AddDays(-7);
                }
                return _dateStart;
            }
        }

        /// <summary>
        /// Gets the end date from the query string, or now if it is missing or invalid
        /// </summary>
        private DateTime DateEnd
        {
            get
            {
                try
                {
                    // Parsed only on the first read; later reads return the stored value.
                    if (_dateEnd == DateTime.MinValue) _dateEnd = DateTime.Parse(Request.QueryString["dtEnd"]);
                }
                catch
                {
                    // A missing or unparsable dtEnd falls back to the current UTC time.
                    _dateEnd = DateTime.UtcNow;
                }

                return _dateEnd;
            }
        }
        #endregion Methods

        #region Page Load

        protected void Page_Load(object sender, EventArgs e)
        {
            Title = GlobalStrings.Browse;
            // Nodes respond to a double click, both for selection and for loading their children.
            tvSiteBrowser.Options.Clicked = "DoubleClicked";
            tvSiteBrowser.Options.LoadOnDemand = "DoubleClicked";

            if (!IsPostBack)
            {
                SetupTree("/");
            }
        }

        private void SetupTree(string path)
        {
            var parentPath = String.Empty;
            // The trailing slash keeps the prefix match and the child path building in
            // GetDirectoryElements consistent.
            if (!path.EndsWith("/")) path += "/";
            txtPath.Text = path;

            // Get directory listing
            var elements = SiteResource.GetDirectoryElements(path, CurrentUser.SiteID, DateStart, DateEnd);

            // Only add the parent directory ".." in the tree view if the supplied parent directory is not the root directory
            if (path != "/")
            {
                // The ".." node is added before the empty check, so a subfolder with no entries
                // still offers a way back up.
                var parentDir = new HyperTreeViewNode
                {
                    ID = Guid.NewGuid().ToString("N"),
                    Text = "..",
                    ImageName = "folder.gif",
                    Expanded = false,
                    ExpandOnDemand = true
                };

                // Get Path one level above
                parentPath = path.TrimEnd('/');
                var i = parentPath.LastIndexOf('/');
                // With "/a/b/" the trimmed text is "/a/b" and the parent becomes "/a/".
                if (i != -1) parentPath = parentPath.Substring(0, i + 1);
                parentDir.Attributes["path"] = parentPath;

                // now add the parent node to the tree view
                tvSiteBrowser.Nodes.Add(parentDir);
            }

            // Check or an unexpected error
            if (elements == null || !elements.Any())
            {
                ResultFailure = GlobalStrings.NoSiteResources;
                return;
            }

            // Add all of the directories
            foreach (var siteDirectory in elements.Where((SiteResource s) => s is SiteDirectory))
            {
                // Names are HTML encoded for display; the path attribute is URL encoded for the
                // client.
                var dir = new HyperTreeViewNode
                {
                    ID = Guid.NewGuid().ToString("N"),
                    Text = HttpUtility.HtmlEncode(siteDirectory.Name),
                    ImageName = "folder.gif",
                    Value = HttpUtility.HtmlEncode(siteDirectory.FullPath + "/"),
                    ExpandOnDemand = true
                };

                dir.Attributes["path"] = HttpUtility.UrlEncode(siteDirectory.FullPath + "/");
                tvSiteBrowser.Nodes.Add(dir);
            }

            // Add all of the files
            foreach (var siteFile in elements.Where((SiteResource s) => s is SiteFile))
            {
                var file = new HyperTreeViewNode
                {
                    ID = Guid.NewGuid().ToString("N"),
                    Text = HttpUtility.HtmlEncode(siteFile.Name)
                };

                file.Attributes["path"] = HttpUtility.UrlEncode(siteFile.FullPath);
                tvSiteBrowser.Nodes.Add(file);
            }
        }

        #endregion Page Load
    }
}
