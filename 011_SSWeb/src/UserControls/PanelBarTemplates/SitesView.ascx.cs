/*
 * Lists configured sites in a paged grid with live status, and turns menu and context-menu picks
 * into popup windows or grid rebuilds. OnInit fills the server list and wires handlers, and
 * Page_Load resets sort and search on first load and then builds the grid. Postback handlers
 * change the sort, search or server on the SiteMetaData instance and rebuild. Every build goes
 * through the static GenerateGrid, which takes rows from GetGridDataSource: sites filtered by
 * server and search, status gathered with one remote call per server that has enabled sites, then
 * sorted and sliced to a window around the visible row.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Dynamic.Core;
using System.Reflection;
using System.Web.UI;
using System.Web.UI.WebControls;
using EvbeDex.Common;
using EvbeDex.Common.IO.Logging;
using EvbeDex.Common.Licensing.Models;
using EvbeDex.HyperControls;
using EvbeDex.Web.WebControls;
using EvbeDex.Web.Controls;
using SSWeb.HelperClasses;
using SSWeb.HelperClasses.GridData.Sites;
using SSWeb.HelperClasses.Licensing;
using SSWeb.HelperClasses.Skinning;
using RalveLia.Config;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.Remoting.Interfaces;
using RalveLia.Config.Remoting.POCO;
using EvbeDex.Web;
using System.Web;
using System.Web.UI.HtmlControls;
using SSWeb.Services;
using MenuItem = EvbeDex.Web.WebControls.MenuItem;

namespace SSWeb.UserControls.PanelBarTemplates
{
    public partial class SitesView : RalveLiaPanelItem
    {
        #region Variables
        protected HtmlGenericControl SectionHeader;
        protected MenuContext contextMenu;
        protected MenuBar menuSites2;
        protected MenuItem btnNewSite;
        protected MenuItem btnDelete;
        protected MenuItem btnRefresh;
        protected MenuItem menuSitesActions;
        protected MenuItem menuSelectAll;
        protected MenuItem menuDelete;
        protected MenuItem menuSeperator;
        protected MenuItem menuViewSite;
        protected MenuItem mnuMoveSite;
        protected MenuItem mnuImportSite;
        protected MenuItem mnuImportSEO;
        protected MenuItem mnuReprossSite;
        protected MenuItem mnuCancelReprocesslogs;
        protected MenuItem mnuRunDiagnostics;
        protected MenuItem menuSitesView;
        protected MenuItem menuSort;
        protected MenuItem menuSitesSortAsc;
        protected MenuItem menuSitesSortDesc;
        protected MenuItem menuSeperator2;
        protected MenuItem menuSitesSortSiteName;
        protected MenuItem menuSitesSortSiteId;
        protected MenuItem menuSitesSortServer;
        protected MenuItem menuSitesSortStatus;
        protected MenuItem menuSeperator3;
        protected MenuItem menuColumns;
        protected HiddenField TheSessionKey;
        protected UpdatePanel up1;
        protected DropDownList ddlServers;
        protected SearchBar SearchBar1;
        protected LinkButton lnkFilter;
        protected SuperHyperGrid hgSites;
        protected JavascriptIncludeControl CommonScripts1;
        protected EvbeDex.Web.Controls.ScriptBlock ScriptBlock1;

        #endregion
        #region Properties
        public string SelectOneItem => GlobalStrings.NoItemSelected;
        public string NoMultipleItems => GlobalStrings.EditErrorText;
        /// <summary>
        /// Comma-joined ids of the checked grid rows, for example "12,15".
        /// </summary>
        public string IDS => string.Join(",", hgSites._actualCheckedRows);
        public int SelectedSiteId { get; set; }
        public string VPath => WebPath.VirtualAppPath;
        public string sessionKey
        {
            get
            {
                // The key lives in a hidden field so it posts back and stays the same across
                // postbacks of one page; the first read with an empty field creates a 32-digit hex
                // key (Guid "n" format) that the grid is given as its SessionKey.
                if (TheSessionKey.Value.IsNullOrEmpty())
                {
                    TheSessionKey.Value = Guid.NewGuid().ToString("n");
                }
                return TheSessionKey.Value;
            }
        }
        #endregion
        protected override void OnInit(EventArgs e)
        {
            // The list is rebuilt here on every request, before posted data picks the selected
            // server.
            LoadServers();
            // The grid calls GetUidsFunc to resolve a range or select-all of site ids over every
            // filtered row, not only the rows loaded in its window.
            hgSites.GetUidsFunc = GetUidsFunc;
            btnRefresh.Click += btnRefresh_Click;
            menuSites2.Clicked += menuAction_Clicked;
            hgSites.SortChanged += HyperGrid1_SortChanged;
            SearchBar1.DoSearch += searchBar_DoSearch;
            SearchBar1.ClearSearch += searchBar_ClearSearch;
            ddlServers.SelectedIndexChanged += ddlServer_SelectedIndexChanged;
            // The context menu's Delete item also drops the cached site settings in session; the
            // delete popup itself is opened by menuAction_Clicked under the "menudelete" id.
            menuDelete.Click += btnDelete_Click;
            //wire New Site button correctly
            btnNewSite.NavigateUrl = "javascript:parent.OpenNewMessage(\"" + WebPath.VirtualAppPath + "Admin/frmSite.aspx\", 800, 600);";
            menuSitesSortServer.Visible = (LicensingHelper.Edition == EditionType.Enterprise);
            // Hooked in OnInit so Page_Load runs in the Load phase; the server list's change
            // event, raised after Load, then rebuilds a grid Page_Load has already built.
            Load += Page_Load;
            base.OnInit(e);
        }
        private List<string> GetUidsFunc(string start, string end, bool all)
        {
            int visibleCount;
            long x;
            // Reads every filtered, sorted row (0 to int.MaxValue) so ids outside the loaded
            // window are included.
            List<string> allRows = GetGridDataSource(sessionKey, out visibleCount, out x, 0, int.MaxValue, SiteMetaData.GetLocalInstance()).Select(p => p.SiteID.ToString()).ToList();
            if (all)
            {
                return allRows;
            }
            int startInd = allRows.IndexOf(start);
            int endInd = allRows.IndexOf(end);
            // An id no longer in the filtered list, or a reversed range, yields an empty list
            // instead of an exception from GetRange.
            if (startInd == -1 || endInd == -1 || startInd > endInd)
            {
                return new List<string>();
            }
            // The range starts at start and stops before end: with ids 4, 7, 9, 12, start "7" and
            // end "12" give indices 1 and 3 and return 7 and 9; start equal to end returns
            // nothing.
            return allRows.GetRange(startInd, endInd - startInd);
        }
        private void btnDelete_Click(object sender, EventArgs e)
        {
            Session.Remove("ConfigSiteSession_Settings");
        }
        protected void Page_Load(object sender, EventArgs e)
        {
            try
            {
                //Cookie hack to overcome IE bug
                var tmpCookie = CookieParser.ModifyValueInCookie(Request, "STHashCookie", "TopBarSection", "SitesManage");
                // Any failure while rewriting the cookie is swallowed so it cannot stop the panel
                // from loading; the cookie is only sent when a value came back.
                if (tmpCookie != null && tmpCookie.Value != null)
                {
                    Response.Cookies.Set(tmpCookie);
                }
            }
            catch { }
            //Block use to check for panel load ajax actions
            string sIDold;
            // When IsPanelLoaded returns true for the "Sites" panel, the id it hands back is
            // checked and auto-selected in the grid.
            if (IsPanelLoaded("Sites", out sIDold))
            {
                hgSites._actualCheckedRows.Add(sIDold);
                hgSites.UseAutoSelect = true;
            }
            var mmd = SiteMetaData.GetLocalInstance();
            // Initialize Control
            if (IsInitialLoad || !IsPostBack)
            {
                // On first load the sort resets to Name ascending and the search clears, with the
                // matching sort menu items checked.
                Session.Remove("ConfigSiteSession_Settings");
                //Set reset header menus
                menuSitesSortAsc.Checked = true;
                menuSitesSortSiteName.Checked = true;
                mmd.SortOrder = "Asc";
                mmd.SortField = "Name";
                mmd.SearchQuery = "";
            }
            mmd.SkinImages = WebPath.VirtualSkinPath + Page.Theme + "/Images/";
            // The stored search text and server choice are copied back into their controls so they
            // match the settings the grid is built with.
            SearchBar1.TextBox.Text = mmd.SearchQuery;
            ddlServers.SelectedValue = mmd.SelectedServer.ToString();
            //Generate Grid
            GenerateGrid(hgSites, false, sessionKey, mmd);

            //Create Context Menu
            contextMenu.CreateContext(hgSites, menuAction_Clicked,
                menuViewSite,
                menuDelete,
                mnuMoveSite,
                mnuImportSEO,
                mnuImportSite,
                mnuReprossSite,
                mnuRunDiagnostics

                );
            //Fill Action Menu
            FillActionMenu();
            //Fill Section Header
            SectionHeader.InnerHtml = string.Format(GlobalStrings.XSites, ConfigSite.GetAll().Count());
        }
        private void btnRefresh_Click(object sender, System.EventArgs e)
        {
            // A refresh rebuilds the grid and clears the checked rows.
            GenerateGrid(true, SiteMetaData.GetLocalInstance());
        }
        private void FillActionMenu()
        {
            //Moving sites requires the Enterprise edition and more than one allowed site
            mnuMoveSite.Visible = (LicensingHelper.Edition == EditionType.Enterprise && LicensingHelper.ProductLicense.MaxSites != 1);
        }

        private void searchBar_ClearSearch(object sender, EventArgs e)
        {
            var mmd = SiteMetaData.GetLocalInstance();
            mmd.SearchQuery = "";
            hgSites.ClearInternalCheckedRows();
            GenerateGrid(true, mmd);
        }
        private void searchBar_DoSearch(object sender, SearchBarDoSearchEventArgs e)
        {
            var mmd = SiteMetaData.GetLocalInstance();
            mmd.SearchQuery = e.Query;
            // Search and server changes rebuild with clearRows true, clearing checks on rows the
            // new filter may hide.
            GenerateGrid(true, mmd);
        }
        private void ddlServer_SelectedIndexChanged(object sender, EventArgs e)
        {
            var mmd = SiteMetaData.GetLocalInstance();
            // Item values are server ids added by LoadServers, so the parse succeeds for any
            // listed item.
            mmd.SelectedServer = int.Parse(ddlServers.SelectedValue);
            hgSites.ClearInternalCheckedRows();
            GenerateGrid(true, mmd);
        }
        /// <summary>
        /// Populates ddlServers with the configured servers
        /// </summary>
        private void LoadServers()
        {
            ConfigServer[] serv = ConfigServer.GetAll();
            // Value 0 is the all-servers choice: GetGridDataSource applies no server filter when
            // SelectedServer is 0.
            ddlServers.Items.Add(GlobalStrings.AllServersForDropDown, 0);
            foreach (ConfigServer server in serv)
                ddlServers.Items.Add(server.Name, server.ID);
        }
        /// <summary>
        /// Handles the sort and action menu items.
        /// </summary>
        protected void menuAction_Clicked(object sender, MenuClickedEventArgs args)
        {
            string visibleId = "";

            int siteid;
            bool saveSort = false;
            var mmd = SiteMetaData.GetLocalInstance();
            if ((args) != null)
            {
                if (args.ClickedItem?.Value != null)
                {
                    // The first pass reads the item's Value: asc or desc sets the order, a field
                    // name sets the sort field, and saveSort asks for a rebuild that keeps the
                    // checked rows.
                    switch (args.ClickedItem.Value.ToLowerInvariant())
                    {
                        case "asc":
                        case "desc":
                            mmd.SortOrder = args.ClickedItem.Value;
                            saveSort = true;
                            break;
                        case "name":
                        case "siteid":
                        case "servername":
                        case "currentstate":
                            mmd.SortField = args.ClickedItem.Value;
                            saveSort = true;
                            break;
                    }
                }
            }

            //Get the site id of one checkedrow
            if (hgSites.CheckedRows.Count > 0)
            {
                // Only the first checked row supplies siteid; actions that accept many sites pass
                // every checked id through ids.
                visibleId = hgSites.CheckedRows[0];
            }
            //Make Sure an item is selected
            if (!int.TryParse(visibleId, out siteid))
            {
                // With no checked row, or a non-numeric first id, no action can run: the grid is
                // rebuilt with checks cleared and the method returns, which also ends sort clicks
                // made with nothing checked.
                GenerateGrid(true, SiteMetaData.GetLocalInstance());
                return;
            }

            string ids = string.Join(",", hgSites.CheckedRows);
            string popupUrl = "";
            // Default popup size for actions that set none; the height is passed before the width
            // to SpawnHyperWindow.
            int popupHeight = 350;
            int popupWidth = 250;

            string outputReturn = "";

            if ((args) != null)
            {
                if(args.ClickedItem?.ID != null)
                {
                    // The second pass switches on the item's ID. Diagnostics, move,
                    // cancel-reprocess and view take one site and call MultipleSitesSelected when
                    // more are checked; reprocess, import, SEO import and delete pass every
                    // checked id, so checking 12 and 15 and choosing mnuImportSite opens
                    // frmReImport.aspx?SiteIDs=12,15 at 350 by 250.
                    switch ((args.ClickedItem.ID ?? "").Trim().ToLowerInvariant())
                    {
                        case "mnurundiagnostics":
                            if (hgSites.CheckedRows.Count > 1)
                            {
                                ScriptManager.RegisterStartupScript(Page, GetType(), "MultiSite", "MultipleSitesSelected();", true);
                            }
                            else
                            {
                                popupUrl = string.Format("{0}Admin/frmDiagnostics.aspx?SiteID={1}", VPath, siteid);
                            }
                            popupHeight = 600;
                            popupWidth = 350;
                            break;
                        case "mnumovesite":
                            if (hgSites.CheckedRows.Count > 1)
                            {
                                ScriptManager.RegisterStartupScript(Page, GetType(), "MultiSite", "MultipleSitesSelected();", true);
                            }
                            else
                            {
                                popupUrl = string.Format("{0}Admin/frmMoveSite.aspx?SiteID={1}", VPath, siteid);
                            }
                            popupHeight = 480;
                            popupWidth = 420;
                            break;
                        case "mnucancelreprocesslogs":
                            if (hgSites.CheckedRows.Count > 1)
                            {
                                ScriptManager.RegisterStartupScript(Page, GetType(), "MultiSite", "MultipleSitesSelected();", true);
                                break;
                            }
                            // With a single checked row, ids equals that row's id, so SiteID gets
                            // one value.
                            popupUrl = string.Format("{0}Admin/Popups/frmCancelReprocessLogs.aspx?SiteID={1}", VPath, ids);
                            break;
                        case "menuviewsite":
                            if (hgSites.CheckedRows.Count > 1)
                            {
                                ScriptManager.RegisterStartupScript(Page, GetType(), "MultiSite", "MultipleSitesSelected();", true);
                                break;
                            }

                            // View only records the site in SelectedSiteId and opens no popup.
                            SelectedSiteId = siteid;

                            break;
                        case "mnureprosssite":
                            popupUrl = string.Format("{0}Admin/frmReprocessSite.aspx?SiteIDs={1}", VPath, ids);
                            break;
                        case "mnuimportsite":
                            popupUrl = string.Format("{0}Admin/frmReImport.aspx?SiteIDs={1}", VPath, ids);
                            break;
                        case "mnuimportseo":
                            popupUrl = string.Format("{0}Admin/Popups/frmRetrieveSEO.aspx?SiteIDs={1}", VPath, ids);
                            break;

                        case "menudelete":
                            popupUrl = string.Format("{0}Admin/Popups/frmSitesDeleteLogs.aspx?SiteID={1}", VPath, ids);
                            break;
                    }
                }
            }
            // An empty popupUrl, as after a multiple-selection warning or an unmatched ID, opens
            // no window.
            if (popupUrl.Length > 0)
            {
                string strFancyScript = string.Format("SpawnHyperWindow(\"{0}\", {1}, {2});", popupUrl, popupHeight, popupWidth, outputReturn);
                ScriptManager.RegisterStartupScript(Page, GetType(), "ShowReprocess", strFancyScript, true);
            }
            if (saveSort)
            {
                // Sort changes rebuild without clearing checks, so the selection survives a
                // re-sort.
                GenerateGrid(false, mmd);
            }
        }
        private void HyperGrid1_SortChanged(object sender, HyperGrid.SortChangedEventArgs args)
        {
            var mmd = SiteMetaData.GetLocalInstance();
            string[] sortData = (args.SortString ?? "").Split(' ');
            // SortString is split on spaces, for example "ServerName desc" into field and order;
            // the sort changes only when the field is a SiteGridRow property and the order is one
            // of the four keywords Dynamic LINQ accepts, otherwise the previous sort is kept.
            if (sortData.Length >= 2 && IsSortableField(sortData[0]) && IsSortOrder(sortData[1]))
            {
                mmd.SortField = sortData[0];
                mmd.SortOrder = sortData[1];
            }
            // The settings are saved and the grid rebuilt with checks cleared whether or not the
            // sort changed.
            mmd.Save(mmd);
            GenerateGrid(true, mmd);
        }
        private static bool IsSortableField(string field)
        {
            // Matching is case-insensitive on public instance properties of SiteGridRow, the row
            // type that GetGridDataSource orders with the sort string.
            return !string.IsNullOrEmpty(field) &&
                   typeof(SiteGridRow).GetProperty(field, BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase) != null;
        }
        private static bool IsSortOrder(string order)
        {
            return string.Equals(order, "asc", StringComparison.OrdinalIgnoreCase) ||
                   string.Equals(order, "desc", StringComparison.OrdinalIgnoreCase) ||
                   string.Equals(order, "ascending", StringComparison.OrdinalIgnoreCase) ||
                   string.Equals(order, "descending", StringComparison.OrdinalIgnoreCase);
        }
        /// <summary>
        /// Gets current status of site
        /// </summary>
        public static string GetCurrently(int siteId)
        {
            string retVal = "";
            string errorText = "";
            try
            {
                // Returns ServerNotOnline at once, without contacting the server, when
                // ServiceCheck reports the site's server inactive.
                ConfigServer server = ConfigSite.GetOne(siteId).GetServer();
                if (!ServiceCheck.IsServerActive(server.ID))
                {
                    return GlobalStrings.ServerNotOnline;
                }
                IServiceOperations obj = QueryHelperFunctions.GetServerOperationsObject(server.IP, -1);
                ServiceCurrentActionInfo info;
                using (new RemotingTracker())
                {
                    info = obj.GetCurrentActionInfoForSite(siteId);
                }

                if (info != null)
                {
                    var currentAction = info.CurrentAction;
                    if (currentAction.HasValue())
                    {
                        // The status text is a global resource named after the action, so action
                        // "X" reads "@SiteStatus_X", with CurrentActionData filling its
                        // placeholder.
                        retVal = string.Format(ResourceManager.GetGlobalResourceString("@SiteStatus_" + currentAction), info.CurrentActionData);
                    }
                    // Errors follow the status text, each CRLF turned into <br><br>.
                    errorText = info.Errors.Replace("\r\n", "<br><br>");
                }
            }
            catch { }
            // Any exception above is swallowed; if no status was set by then, the result becomes
            // WaitingForData.
            if (retVal.Length == 0)
            {
                retVal = GlobalStrings.WaitingForData;
            }
            if (errorText.Length > 0)
            {
                retVal += errorText;
            }
            return retVal;
        }
        #region Grid Generation/Columns
        /// <summary>
        /// Instance entry point for the handlers: optionally clears checked rows, then does a
        /// non-callback build so data is bound.
        /// </summary>
        public void GenerateGrid(bool clearRows, SiteMetaData mmd)
        {
            if (clearRows)
            {
                hgSites.ClearInternalCheckedRows();
            }
            this.hgSites = GenerateGrid(hgSites, false, sessionKey, mmd);
        }
        public static SuperHyperGrid GenerateGrid(SuperHyperGrid superHyperGrid, bool isCallback, string sessionKey, SiteMetaData mmd)
        {
            // The "SitesViewDeleteClicked" session entry is consumed once: when present it is
            // removed and the grid's checked rows are cleared on this build.
            if (HttpContext.Current.Session["SitesViewDeleteClicked"] != null)
            {
                HttpContext.Current.Session.Remove("SitesViewDeleteClicked");
                superHyperGrid.ClearInternalCheckedRows();
            }

            // Columns are recreated on every build, before the sort string is applied.
            CreateColumns(superHyperGrid, sessionKey, mmd);

            superHyperGrid.SortString = mmd.GetSortString();
            superHyperGrid.SessionKey = sessionKey;
            // Type.ToString gives the namespace-qualified name of svcLocalGrid, to which
            // ".GetData" is appended.
            superHyperGrid.WebService = typeof(svcLocalGrid) + ".GetData";
            superHyperGrid.ShowHeader = false;
            superHyperGrid.EmptyPreviewUrl = WebPath.VirtualAppPath + "Admin/frmEmptyPreviewOuter.aspx?type=sites";
            superHyperGrid.DeleteKeyCallback = "DoDelete";


            // A callback build only resets StartRow and binds no data; otherwise rows around the
            // visible row are fetched and bound.
            if (isCallback)
            {
                superHyperGrid.StartRow = 0;
            }
            else
            {
                // The window runs from 50 rows above to 75 rows below VisibleRow: VisibleRow 200
                // loads rows 150 to 274, while VisibleRow 30 clamps start to 0 and loads rows 0 to
                // 104.
                int start = superHyperGrid.VisibleRow - 50;
                int end = superHyperGrid.VisibleRow + 75;
                if (start < 0)
                {
                    start = 0;
                }
                int rows;
                long x;
                superHyperGrid.DataSource = GetGridDataSource(sessionKey, out rows, out x, start, end, mmd);
                // dirtyKey is the UTC tick count taken when the data was read; TotalRows is the
                // filtered count before paging.
                superHyperGrid.dirtyKey = x.ToString();
                superHyperGrid.WebServiceKey = "SitesView";
                superHyperGrid.StartRow = start;
                superHyperGrid.TotalRows = rows;
                superHyperGrid.DataBind();
            }
            return superHyperGrid;
        }
        public static List<SiteGridRow> GetGridDataSource(string sessionKey, out int virtualCount, out long lastUpdate, int startRow, int endRow, SiteMetaData mmd)
        {
            lastUpdate = DateTime.UtcNow.Ticks;
            ConfigSite[] cs = ConfigSite.GetAll();
            if (mmd.SelectedServer != 0)
            {
                cs = cs.Where(i => (i.ServerID == mmd.SelectedServer)).ToArray();
            }
            // A site matches when the query is found in its name, equals its id as an invariant
            // string, or is found in its server's name, so query "12" matches site 12, sites with
            // 12 in the name, and every site on a server named with 12.
            var data =
               from s in cs
               where
               (s.Name.IndexOfInvariant(mmd.SearchQuery) != -1) ||
               (s.ID.ToInvariantString() == mmd.SearchQuery) ||
               (s.GetServer().Name.ContainsInvariantSafe(mmd.SearchQuery))
               select s;
            // Counted after filtering but before paging, so it is the grid's total row count.
            virtualCount = data.Count();
            cs = data.ToArray();
            // CurrentState starts empty; a site whose status cannot be fetched keeps that empty
            // value.
            IEnumerable<SiteGridRow> gridRows =
                (from s in cs
                select new SiteGridRow
                {
                    SiteID = s.ID,
                    Name = s.Name,
                    ServerName = GetServerName(s.ServerID),
                    ServerID = s.ServerID,
                    CurrentState = ""
                }).ToList();
            //Get the active status of all sites
            Dictionary<int, List<int>> dict = new Dictionary<int, List<int>>();
            // Sites with logging off are marked Disabled and never queried; enabled sites are
            // grouped by server id so each server is asked once for all its sites.
            foreach (var row in gridRows)
            {
                //Not Active
                if (!ConfigSiteSettings.GetOne(row.SiteID).LogFileEnabled)
                {
                    row.CurrentState = GlobalStrings.Disabled;
                }
                else
                {
                    List<int> lst = dict.GetValueOrDefault(row.ServerID);
                    if (lst == null)
                    {
                        lst = new List<int>();
                        dict[row.ServerID] = lst;
                    }
                    lst.Add(row.SiteID);
                }
            }
            Dictionary<int, string> status = new Dictionary<int, string>();
            //Add in the error links and get the service status
            foreach (var kvp in dict)
            {
                try
                {
                    // An inactive server gets ServerNotOnline for each of its sites without a
                    // remote call.
                    if (!ServiceCheck.IsServerActive(kvp.Key))
                    {
                        foreach (var siteId in kvp.Value)
                        {
                            status[siteId] = GlobalStrings.ServerNotOnline;
                        }
                        continue;
                    }
                    IServiceOperations serviceOps = QueryHelperFunctions.GetServerOperationsObject(RalveLia.Config.ConfigServer.GetOne(kvp.Key).IP, -1);
                    List<ServiceCurrentActionInfo> info;
                    using (new RemotingTracker())
                    {
                        //Might need to be limited
                        info = serviceOps.GetCurrentActionInfoForSites(kvp.Value.ToArray());
                    }
                    // A null reply leaves that server's sites without status, as does an exception
                    // caught below.
                    if (info == null)
                    {
                        continue;
                    }

                    foreach (var serviceCurrentActionInfo in info)
                    {
                        string actionStr = "";
                        string currentAction = serviceCurrentActionInfo.CurrentAction;
                        if (currentAction.HasValue())
                        {
                            // Each reply is formatted as in GetCurrently: resource "@SiteStatus_"
                            // plus the action, WaitingForData when that yields nothing, then
                            // errors with CRLF turned into <br><br>, keyed by the SiteID in the
                            // reply.
                            actionStr = string.Format(ResourceManager.GetGlobalResourceString("@SiteStatus_" + currentAction), serviceCurrentActionInfo.CurrentActionData);
                        }
                        if (actionStr.Length == 0)
                        {
                            actionStr = GlobalStrings.WaitingForData;
                        }
                        actionStr += serviceCurrentActionInfo.Errors.Replace("\r\n", "<br><br>");
                        status[serviceCurrentActionInfo.SiteID] = actionStr;
                    }
                }
                catch
                {
                    //Just Ignore Site, they couldnt get info so whatever
                }
            }
            foreach (var sv in gridRows)
            {
                // Only non-empty statuses overwrite CurrentState, so Disabled and the empty
                // default stay for sites without a reply.
                var response = status.GetValueOrDefault(sv.SiteID);
                if (!string.IsNullOrEmpty(response))
                {
                    sv.CurrentState = response;
                }
            }

            // Dynamic LINQ sorts the full list after statuses are filled, so CurrentState sorts
            // too; only then is the window taken with Skip(startRow).Take(endRow - startRow).
            return gridRows.AsQueryable().OrderBy(mmd.GetSortString()).Skip(startRow).Take(endRow - startRow).ToList();
        }
        private static void CreateColumns(SuperHyperGrid superHyperGrid, string sessionKey, SiteMetaData mmd)
        {
            // The first two columns, a details URL and a checkbox, are keyed by SiteID; the
            // preview assignment below casts Columns[0], so it must remain the HGUrlColumn.
            superHyperGrid.Columns = new List<HGDataColumn>
            {
                new HGUrlColumn("SiteID", WebPath.VirtualAppPath + "Admin/frmSiteDetails.aspx?SiteID={0}"),
                new HGCheckBoxColumn("SiteID"),
            };
            // A click on a site shows its details in the content frame, as the other panels' grids do.
            superHyperGrid.PreviewUrlColumn = (HGUrlColumn)superHyperGrid.Columns[0];
            superHyperGrid.PreviewPaneCallback = "NavPreviewPane";
            // Each column's sort strings use the SiteGridRow property name, which is what
            // IsSortableField checks when the grid reports a sort change.
            superHyperGrid.AddColumn(new HGDataColumn("Name", GlobalStrings.SiteName) { AutoSort = "Name" }).EnableSorting("Name asc", "Name desc");
            superHyperGrid.AddColumn(new HGNumberColumn("SiteID", GlobalStrings.SiteId) { AutoSort = "SiteID" }).EnableSorting("SiteID asc", "SiteID desc");
            superHyperGrid.AddColumn(new HGDataColumn("ServerName", GlobalStrings.Server) { AutoSort = "ServerName" }).EnableSorting("ServerName asc", "ServerName desc");
            superHyperGrid.AddColumn(new HGDataColumn("CurrentState", GlobalStrings.Status) { AutoSort = "CurrentState" }).EnableSorting("CurrentState asc", "CurrentState desc");
        }
        private static string GetServerName(int serverId)
        {
            try
            {
                // A server that cannot be read yields an empty name instead of stopping the whole
                // list.
                return ConfigServer.GetOne(serverId).Name;
            }
            catch
            {
                return "";
            }
        }
        #endregion
    }
}
