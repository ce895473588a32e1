/*
 * Lists configured sites in a grid that can be searched, sorted and paged, and launches actions on
 * a chosen site. Search text, sort order and page index are kept in session state, so they survive
 * postbacks and later visits. Most handlers end by calling GenerateGrid, which filters, sorts,
 * pages and binds the sites. The grid first shows "loading" spans for each row. GenerateGrid also
 * queues a SiteInfoCallback script listing the shown site IDs, and exposes SiteInfoLookup as a
 * page method that reads live status text for given IDs from each site's server.
 */
using System;
using System.Collections.Generic;
using System.Web.Services;
using System.Linq;
using System.Web.UI;
using System.Web.Script.Serialization;

using EvbeDex.HyperControls;
using EvbeDex.Web.Controls;
using EvbeDex.Web.WebControls;

using SSWeb.HelperClasses;
using SSWeb.HelperClasses.Licensing;
using RalveLia;
using RalveLia.Config;
using RalveLia.Config.Remoting.Interfaces; using RalveLia.Config.Remoting.POCO;
using System.Data;
using EvbeDex.Web;
using EvbeDex.MasterPages.V5;

namespace SSWeb.Admin
{
    public partial class frmSites : CustomPage
    {
        #region Properties

        public string SelectOneItem
        {
            get { return GlobalStrings.NoItemSelected; }
        }

        public string NoMultipleItems
        {
            get { return GlobalStrings.EditErrorText; }
        }

        /// <summary>
        /// Holds one result row of SiteInfoLookup. Its field names become the property names of the
        /// JSON objects returned to the browser.
        /// </summary>
        [Serializable]
        public class SiteStatusData
        {
            public int siteId;
            public string currently = "";
            public string status = "";
        }

        public string SortString
        {
            // The value has the form "column [asc|desc]", which GetSitesSorted parses. With
            // nothing stored, it defaults to sorting by name ascending.
            get { return this.Session["SiteSortString"] as string ?? "name asc"; }
            set { this.Session["SiteSortString"] = value; }
        }

        private string SearchString
        {
            // DoSearch stores this text upper-cased. It is also restored into the search box on a
            // fresh page load.
            get { return (this.Session["LastSiteSearchString"] != null ? (string)this.Session["LastSiteSearchString"] : string.Empty); }
            set { this.Session["LastSiteSearchString"] = value; }
        }

        private int SavedPageNum
        {
            // This is a zero-based page index: GenerateGrid multiplies it by rows per page to find
            // the first row shown.
            get { return (this.Session["LastSiteSavedPageNum"] != null ? (int)this.Session["LastSiteSavedPageNum"] : 0); }
            set { this.Session["LastSiteSavedPageNum"] = value; }
        }

        public string ReprocessPostbackScript
        {
            // Returns client script that posts back as if btnRefresh were clicked, so page script
            // can trigger GenerateGrid.
            get { return ClientScript.GetPostBackEventReference(this.btnRefresh, ""); }
        }

        public string Delete
        {
            // Returns client script that posts back as btnDelete, so the delete handler can be run
            // from client code.
            get { return ClientScript.GetPostBackEventReference(this.btnDelete, ""); }
        }

        #endregion

        #region Event Handlers

        protected override void OnInit(EventArgs e)
        {
            this.menuAction.Clicked += this.menuAction_Clicked;
            this.HyperGrid1.SortChanged += new HyperGrid.SortChangedEventHandler(this.HyperGrid1_SortChanged);
            this.HyperGrid1.RegenerateGrid += new HyperGrid.RegenerateGridEventHandler(this.HyperGrid1_RegenerateGrid);
            // New opens the site editor entirely on the client; "return false" stops the button
            // from posting back.
            this.btnNew.ClientSideScriptOnClick = "OpenNewMessage('" + VPath + "Admin/frmSite.aspx', 800, 600, ''); return false;";
            this.btnEdit.Click += new EventHandler(this.btnEdit_Click);
            this.btnDelete.Click += new EventHandler(this.btnDelete_Click);
            this.btnRefresh.Click += new EventHandler(this.btnRefresh_Click);
            this.searchBar.DoSearch += new EventHandler<SSWeb.UserControls.SearchBarDoSearchEventArgs>(searchBar_DoSearch);
            this.searchBar.ClearSearch += new EventHandler(searchBar_ClearSearch);
            this.Load += new EventHandler(this.Page_Load);
            base.OnInit(e);
        }

        protected void Page_Load(object sender, System.EventArgs e)
        {
            // These steps run on every request, postbacks included, while the search, page and
            // grid restore below runs only on the first load.
            ShowGridFooter = true;
            this.HyperGrid1.UseAutoFocus = false;
            FillActionMenu();
            InitializeMenu();


            if (!IsPostBack)
            {
                // A fresh load restores the last search and page, and drops the cached
                // "ConfigSiteSession_Settings" session entry before building the grid.
                this.searchBar.TextBox.Text = SearchString;
                HyperPager1.CurrentPageIndex = SavedPageNum;
                Session.Remove("ConfigSiteSession_Settings");
                GenerateGrid();
            }
        }

        #region Private Methods

        private void InitializeMenu()
        {
            HyperContextMenu1.CreateHyperMenu(HyperGrid1, new EvbeDex.HyperControls.MenuClickedEventHandler(this.menuAction_Clicked),
                this.btnNew, this.btnEdit, this.btnDelete, this.menuAction, this.btnRefresh);
        }

        private void FillActionMenu()
        {
            this.menuActionRoot.Items.Add(new HyperMenuItem(Strings.MENU.SiteDiagnostics, "mnuRunDiagnostics"));
            this.menuActionRoot.Items.Add(new HyperMenuItem(Strings.MENU.ReprocessSite, "mnuReprossSite"));
            this.menuActionRoot.Items.Add(new HyperMenuItem(Strings.MENU.ReimportSite, "mnuImportSite"));
            // Move Site is offered only on enterprise installs whose license allows a number of
            // sites other than exactly one.
            if (IsEnterprise && LicensingHelper.ProductLicense.MaxSites != 1)
                this.menuActionRoot.Items.Add(new HyperMenuItem(Strings.MENU.MoveSite, "mnuMoveSite"));
        }

        /// <summary>
        /// Clear search criteria and set search to last saved page number. Refresh datagrid
        /// </summary>
        private void searchBar_ClearSearch(object sender, EventArgs e)
        {
            // Both the saved page and the pager go back to the first page, because the old page
            // index may not exist in the unfiltered list.
            SearchString = string.Empty;
            SavedPageNum = 0;
            HyperPager1.CurrentPageIndex = 0;
            GenerateGrid();
        }

        /// <summary>
        /// Save search criteria and rest to page 1. Refresh datagrid.
        /// </summary>
        private void searchBar_DoSearch(object sender, SSWeb.UserControls.SearchBarDoSearchEventArgs e)
        {
            // The search restarts at page 0. GenerateGrid also compares this text with each site
            // ID's string form, so a search for "12" matches site 12 as well as names containing
            // "12".
            SearchString = e.Query.ToUpperInvariant();
            SavedPageNum = 0;
            HyperPager1.CurrentPageIndex = 0;
            GenerateGrid();
        }

        private void btnRefresh_Click(object sender, System.EventArgs e)
        {
            GenerateGrid();
        }

        protected void menuAction_Clicked(object sender, MenuClickedEventArgs args)
        {
            // Only the first checked row is used. If nothing is checked, or the value is not an
            // integer, the grid is refreshed and no action runs.
            string siteId = "";

            // abort if there isn't a site selected
            if (this.HyperGrid1.CheckedRows.Count > 0)
                siteId = this.HyperGrid1.CheckedRows[0];

            int selectedSiteID;

            if (!int.TryParse(siteId, out selectedSiteID))
            {
                GenerateGrid();
                return;
            }

            // figure what page is needed
            string tarPage = "";
            string tarPageForStartup = "";
            // These values are passed to SpawnHyperWindow as height then width. Most popups use
            // 350 by 250, and Move Site widens that to 450 by 300.
            int startUpHeight = 350;
            int startUpWidth = 250;
            
            // The menu value is trimmed and lower-cased, so the "mnuRunDiagnostics" item added in
            // FillActionMenu matches "mnurundiagnostics" here.
            switch ((args.ClickedItem.Value ?? "").Trim().ToLowerInvariant())
            {
                case "mnurundiagnostics":
                    tarPageForStartup = String.Format("{0}Admin/frmDiagnostics.aspx?SiteID={1}", VPath, selectedSiteID);
                    break;
                case "mnureprosssite":
                    tarPageForStartup = string.Format("{0}Admin/frmReprocessSite.aspx?SiteID={1}", VPath, selectedSiteID);
                    break;
                case "mnuimportsite":
                    tarPageForStartup = string.Format("{0}Admin/frmReImport.aspx?SiteID={1}", VPath, selectedSiteID);
                    break;
                case "mnumovesite":
                    tarPageForStartup = string.Format("{0}Admin/frmMoveSite.aspx?SiteID={1}", VPath, selectedSiteID);
                    startUpHeight = 450;
                    startUpWidth = 300;
                    break;
                case "mnulogsimported":
                    tarPage = string.Format("~/Admin/frmLogsImported.aspx?SiteID={0}", selectedSiteID);
                    break;
                case "mnuseoprocessingstatus":
                    tarPage = string.Format("~/Admin/frmSeoProcessingStatus.aspx?SiteId={0}", selectedSiteID);
                    break;
            }

            // send to the page needed
            if (tarPageForStartup.Length > 0)
            {
                // For example, Run Diagnostics on site 7 queues
                // SpawnHyperWindow("{VPath}Admin/frmDiagnostics.aspx?SiteID=7", 350, 250). Popup
                // actions keep this page and rebind it, whereas tarPage actions leave it through a
                // redirect.
                string startUpScript = string.Format("SpawnHyperWindow(\"{0}\", {1}, {2});", tarPageForStartup, startUpHeight, startUpWidth);
                ScriptManager.RegisterStartupScript(this.Page, GetType(), "ShowReprocess", startUpScript, true);
                GenerateGrid();
            }
            else if (tarPage.Length > 0)
                this.Response.Redirect(tarPage);
            else
                GenerateGrid();
        }

        private void HyperGrid1_SortChanged(object sender, HyperGrid.SortChangedEventArgs args)
        {
            // cache for later
            this.SortString = args.SortString;

            // refresh
            GenerateGrid();
        }

        private void HyperGrid1_RegenerateGrid(object sender, EventArgs args)
        {
            // cache for later
            SavedPageNum = HyperPager1.CurrentPageIndex;

            // refresh
            GenerateGrid();
        }

        private void btnEdit_Click(object sender, System.EventArgs e)
        {
            int siteId;
            // FirstOrDefault gives null when nothing is checked. TryParse then fails and no editor
            // opens, but the grid is still rebound.
            if (int.TryParse(this.HyperGrid1.CheckedRows.FirstOrDefault(), out siteId))
                ScriptManager.RegisterStartupScript(this.Page, GetType(), "EditSite", "OpenNewMessage('" + VPath + "Admin/frmSite.aspx?SiteID=" + siteId + "', 800, 600, '');", true);
            GenerateGrid();
        }

        private void btnDelete_Click(object sender, System.EventArgs e)
        {
            // set data
            string siteIds = "";
            int result;
            // Builds a comma-separated ID list from the checked rows and skips any value that is
            // not numeric. For example, checked values "3", "x" and "8" give "3, 8".
            foreach (string str in this.HyperGrid1.CheckedRows)
            {
                if (int.TryParse(str, out result))
                {
                    if (siteIds != "")
                        siteIds += ", ";
                    siteIds += result;
                }
            }

            // The cached site settings are dropped before deletion. The popup is opened only when
            // at least one valid ID was found, and DoRefresh is passed to it as the callback.
            this.Session.Remove("ConfigSiteSession_Settings");
            if (siteIds.HasValue())
                ScriptManager.RegisterStartupScript(this.Page, GetType(), "ShowReprocess", "SpawnHyperWindow(\"" + EvbeDex.Web.WebPath.VirtualAppPath + "Admin/Popups/frmSitesDeleteLogs.aspx?SiteID=" + siteIds + "\", 340, 140, DoRefresh);", true);

            // refresh
            GenerateGrid();
        }

        #endregion

        #endregion

        #region Public Methods

        /// <summary>
        /// Generate the grid data based on SearchString, sort, and page number
        /// </summary>
        public void GenerateGrid()
        {

            // Any exception from loading, filtering or binding is swallowed, so a failure here
            // only leaves the grid as it was before this call.
            try
            {
                // get the sites
                ConfigSite[] sites = ConfigSite.GetAll();

                // display list count
                this.lblSiteCounter.Text = string.Format(PageString("StatusBarText"), sites.Length);

                // get settings
                ConfigSettings settings = AppConfigFile.Settings;
                // A RowsPerPage setting of 0 means the default of 20 rows. The site counter above
                // shows the count of all sites, before the search filter is applied.
                int rowsPerPage = settings.RowsPerPage == 0 ? 20 : settings.RowsPerPage;

                // remove non-search results
                sites = sites.Where(s => s.Name.IndexOfInvariant(SearchString) != -1 ||
                                         s.ID.ToInvariantString() == SearchString)
                             .ToArray();

                // sort
                sites = this.GetSitesSorted(sites);

                // calc pages
                int total = sites.Length;
                // The total is taken before paging so the pager can size itself. For example, with
                // 20 rows per page and page index 2, rows 40 to 59 of the sorted list are shown.
                int rowIndex = rowsPerPage * this.HyperPager1.CurrentPageIndex;

                // remove non-page results
                sites = sites.Skip(rowIndex)
                             .Take(rowsPerPage)
                             .ToArray();


                // This query is deferred, so the per-site settings and server lookups run only
                // when QuickBind's ToList enumerates it. The "loading" spans carry IDs built from
                // the site ID, so client code can later replace their text for each row.
                var fillerData = sites.Select(s => new
                {
                    imgLink = StatusPicture(s.ID),
                    Name = s.Name,
                    SiteID = s.ID,
                    ServerName = this.GetServerName(s.ServerID),
                    editURL = string.Format("frmSite.aspx?SiteId={0}", s.ID),
                    CurrentState = this.GetCurrentState(s.ID),
                    Currently = string.Format("<span id=\"spnCurrently{0}\">{1}</span>", s.ID, GlobalStrings.Loading),
                    Status = string.Format("<span id=\"spnCurrentState{0}\">{1}</span>", s.ID, GlobalStrings.Loading)
                });

                // Only the IDs on the current page are sent. For example, a page holding sites 4,
                // 9 and 12 emits "SiteInfoCallback([4,9,12]);".
                List<int> siteList = sites.Select(s => s.ID).ToList();
                JavaScriptSerializer jsSer = new JavaScriptSerializer();
                string siteListJson = string.Format("SiteInfoCallback({0});", jsSer.Serialize(siteList));
                ScriptManager.RegisterStartupScript(Page, GetType(), "SiteIdList", siteListJson, true);
                ((Inner)Master).EnablePageMethods();

                // set the data
                this.SetupHyperGrid();
                // The pager gets the filtered total, not the page count, and is hidden when no
                // site matches the search.
                this.HyperPager1.SetupPageLimits(rowsPerPage, total);
                this.HyperGrid1.QuickBind(fillerData.ToList());
                this.HyperPager1.Visible = total > 0;
            }
            catch
            {}
        }

        #endregion

        #region Private Methods

        // info will lookup the site name and server name as well, as opposed to referring to their respective ID's
        private ConfigSite[] GetSitesSorted(ConfigSite[] sites)
        {
            // Parses the sort string: "servername desc" gives column "servername" and a descending
            // sort. Anything other than exactly two words with "desc" second sorts ascending.
            string[] sorts = SortString.Trim().ToLowerInvariant().Split(' ');
            string orderByColumn = sorts[0];
            bool ascSort = !(sorts.Length == 2 && sorts[1] == "desc");

            switch (orderByColumn)
            {
                case "name":
                    return ascSort ? sites.OrderBy(s => s.Name).ToArray() : sites.OrderByDescending(s => s.Name).ToArray();
                case "siteid":
                    return ascSort ? sites.OrderBy(s => s.ID).ToArray() : sites.OrderByDescending(s => s.ID).ToArray();
                case "servername":
                    return ascSort ? sites.OrderBy(s => GetServerName(s.ServerID)).ToArray() : sites.OrderByDescending(s => GetServerName(s.ServerID)).ToArray();
                case "currentstate":
                    return ascSort ? sites.OrderBy(s => GetCurrentState(s.ID)).ToArray() : sites.OrderByDescending(s => GetCurrentState(s.ID)).ToArray();
            }

            // Any other column, including the "currently" and "status" columns, falls back to
            // sorting by name ascending.
            return sites.OrderBy(s => s.Name).ToArray();
        }

        private void SetupHyperGrid()
        {
            // The first column supplies the double-click URL and the checkbox column is keyed on
            // the site ID. CheckedRows therefore holds site ID strings, which the handlers above
            // parse with int.TryParse.
            HyperGrid1.Columns = new List<HGDataColumn>
            {
                new HGUrlColumn("editURL"),
                new HGCheckBoxColumn("siteid"),
                new HGImageColumn("imgLink", SkinImages + "16x16/{0}") { CssClass = "SmallImage" },
                new HGDataColumn("name", GlobalStrings.SiteName) { AutoSort = "name" },
                new HGNumberColumn("siteid", GlobalStrings.SiteId) { AutoSort = "siteid", HorizontalAlign = System.Web.UI.WebControls.HorizontalAlign.Center},
                new HGDataColumn("servername",GlobalStrings.ServerName) { AutoSort = "servername", HorizontalAlign = System.Web.UI.WebControls.HorizontalAlign.Center},
                new HGDataColumn("currentstate",GlobalStrings.currentstate) { AutoSort = "currentstate", HorizontalAlign = System.Web.UI.WebControls.HorizontalAlign.Center},
                new HGDataColumn("currently",GlobalStrings.currently) { AutoSort = "currently", HorizontalAlign = System.Web.UI.WebControls.HorizontalAlign.Center},
                new HGDataColumn("status",GlobalStrings.Status) { AutoSort = "status", HorizontalAlign = System.Web.UI.WebControls.HorizontalAlign.Center}
            };
            HyperGrid1.DoubleClickUrlColumn = HyperGrid1.Columns[0] as HGUrlColumn;
            HyperGrid1.DoubleClickCallback = "OpenSite";
            HyperGrid1.SortDownImg = SkinImages + "Misc/down.gif";
            HyperGrid1.SortUpImg = SkinImages + "Misc/up.gif";
            HyperGrid1.SortString = this.SortString;
        }

        /// <summary>
        /// Maps the site's CurrentAction, compared without case, to display text. "reprocessing"
        /// and "reprocessing2" show the same text, and any unrecognised value shows as Running.
        /// </summary>
        private string GetCurrentState(int siteID)
        {
            ConfigSiteSettings settings = ConfigSiteSettings.GetOne(siteID);
            switch (settings.CurrentAction.ToLower())
            {
                case "moving":
                    return PageString("Moving");
                case "reimporting":
                    return PageString("ReImporting");
                case "reprocessing":
                    return PageString("ReProcessingStats");
                case "reprocessing2":
                    return PageString("ReProcessingStats");
                case "paused":
                    return PageString("Paused");
                case "disabled":
                    return PageString("Disabled");
                default:
                    return GlobalStrings.Running;
            }
        }

        /// <summary>
        /// The returned file name is combined with SkinImages + "16x16/" by the image column. Only
        /// paused and disabled sites get their own icon.
        /// </summary>
        private string StatusPicture(int siteID)
        {
            ConfigSiteSettings settings = ConfigSiteSettings.GetOne(siteID);
            switch (settings.CurrentAction.ToLower())
            {
                case "paused":
                    return "WaitingStatus.gif";
                case "disabled":
                    return "ClosedStatus.gif";
                default:
                    return "openstatus.gif";
            }
        }

        private string GetServerName(int serverId)
        {
            // Any exception from the lookup leaves the name empty instead of failing the grid. An
            // empty name sorts first in the servername sort.
            string serverName = "";
            try
            {
                serverName = ConfigServer.GetOne(serverId).Name;
            }
            catch {}
            return serverName;
        }

        #endregion

        #region Web Methods

        /// <summary>
        /// This static page method returns one entry per requested ID, in the same order as the
        /// input array.
        /// </summary>
        [WebMethod]
        public static SiteStatusData[] SiteInfoLookup(int[] siteIds)
        {
            var returnData = new List<SiteStatusData>();
            string status;
            foreach (int siteID in siteIds)
            {
                var currently = GetCurrently(siteID, out status);
                returnData.Add(new SiteStatusData() { siteId = siteID, status = status, currently = currently });
            }
            return returnData.ToArray();
        }

        // status is used to return the TOP TEXT ROW if errors exist
        public static string GetCurrently(int siteId, out string status)
        {
            // Reads the first row of SiteCurrentStatus on the site's own server, with the timeout
            // converted from seconds to milliseconds. The row's currentAction selects an
            // "@SiteStatus_" resource used as a format string, filled with currentActionData. Its
            // errors text becomes the status, with each CRLF replaced by two <br> tags. An
            // exception's message becomes the status instead. Empty results fall back to Idle and
            // OK.
            string currently = "";
            status = "";

            // get current serv for the site
            try
            {
                // get data
                ConfigServer serv = ConfigSite.GetOne(siteId).GetServer();
                // bottom text
                DataTable t = ServiceCommunication.ExecuteQuery(serv.IP, "select * from SiteCurrentStatus(" + siteId + ")", XmlAppSettings.QueryTimeoutSeconds * 1000).TableData;

                // status strings
                if (t.Rows.Count > 0)
                {
                    string action = t.Rows[0]["currentAction"].ToString();
                    if (action.HasValue())
                        currently = string.Format(EvbeDex.Common.ResourceManager.GetGlobalResourceString("@SiteStatus_" + action), t.Rows[0]["currentActionData"]);

                    status = t.Rows[0]["errors"].ToString().Replace("\r\n", "<br><br>");
                }
            }
            catch (Exception ex)
            {
                status = ex.Message;
            }

            // set defaults
            if (currently.Length == 0)
                currently = GlobalStrings.Idle;
            if (status.Length == 0)
                status = GlobalStrings.OK;

            return currently;
        }

        #endregion
    }
}
