/*
 * Lists the signed-in account's custom reports in a paged, sortable, searchable grid, and rebuilds
 * that grid when the user refreshes, searches, sorts or uses the menu. Each handler gets the
 * shared CustomReportMetaData instance, updates its search or sort values, and passes it to
 * GenerateGrid. GenerateGrid sets the columns, sort and service settings on hgSites, then binds a
 * window of rows from GetGridDataSource. GetGridDataSource filters the account's reports by name,
 * then sorts and pages them. GetUidsFunc reuses it over the full range to turn row IDs into
 * selection ranges.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Linq.Dynamic.Core;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Xml.Linq;
using EvbeDex.HyperControls;
using EvbeDex.Web.Controls;
using System.Xml.Serialization;
using SSWeb.HelperClasses.Skinning;
using SSWeb.HelperClasses;
using SSWeb.HelperClasses.GridData.CustomReports;
using EvbeDex.Web.WebControls;
using EvbeDex.Common;
using EvbeDex.Web;
using RalveLia.Config.ConfigFiles;
using SSWeb.HelperClasses.GridData;

namespace SSWeb.UserControls.PanelBarTemplates
{
    public class CustomReportsView : RalveLiaPanelItem
    {
        /// <summary>
        /// Filled by CurrentUser on first read, so the config lookup runs at most once per control
        /// instance.
        /// </summary>
        private ConfigUser _currentUser;
        protected ButtonBarIcon btnRefresh;
        protected System.Web.UI.HtmlControls.HtmlGenericControl SectionHeader;
        protected MenuBar menuItems;
        protected EvbeDex.Web.WebControls.MenuItem btnDelete;
        protected EvbeDex.Web.WebControls.MenuItem btnNewSite;
        protected EvbeDex.Web.WebControls.MenuItem menuContactsActions;
        protected EvbeDex.Web.WebControls.MenuItem menuSelectAll;
        protected EvbeDex.Web.WebControls.MenuItem menuDelete;
        protected MenuContext contextMenu;
        protected HiddenField TheSessionKey;
        protected SearchBar SearchBar1;
        protected LinkButton lnkFilter;
        protected DeleteConfirmation AP1;
        protected SuperHyperGrid hgSites;
        protected ScriptBlock ScriptBlock1;

        public string SelectOneItem { get { return GlobalStrings.NoItemSelected; } }
        public string NoMultipleItems { get { return GlobalStrings.EditErrorText; } }
        /// <summary>
        /// Client script reference that posts back as btnDelete, which raises btnDelete_Click on
        /// the server.
        /// </summary>
        public string Delete { get { return this.Page.ClientScript.GetPostBackEventReference(btnDelete, ""); } }
        public string VPath { get { return WebPath.VirtualAppPath; } }
        public string sessionKey
        {
            // The first read with an empty hidden field stores a new 32-digit hex GUID there. The
            // posted form then carries the same key back, so every grid build in later requests
            // uses it.
            get
            {
                if (TheSessionKey.Value.IsNullOrEmpty())
                    TheSessionKey.Value = System.Guid.NewGuid().ToString("n");
                return TheSessionKey.Value;
            }
        }
        /// <summary>
        /// Gets the current user to retrieve data from the config file.
        /// </summary>
        /// <value>The current user.</value>
        protected ConfigUser CurrentUser
        {
            get
            {
                if (_currentUser == null)
                {
                    Authentication context = Authentication.ActiveAccount;
                    _currentUser = ConfigUser.GetOne(context.SiteID, context.Username, Authentication.IsImpersonating);
                }
                return _currentUser;
            }
        }
        #region OnInit
        /// <summary>
        /// Adds event handlers to controls and sets javascript to be added to onclick attributes.
        /// </summary>
        /// <param name="e"></param>
        protected override void OnInit(EventArgs e)
        {
            // The grid calls this delegate to turn a start and an end row ID into the IDs between
            // them.
            hgSites.GetUidsFunc = GetUidsFunc;
            btnRefresh.Click += new EventHandler(btnRefresh_Click);
            menuItems.Clicked += new EventHandler<MenuClickedEventArgs>(menuAction_Clicked);
            hgSites.SortChanged += new EvbeDex.HyperControls.HyperGrid.SortChangedEventHandler(HyperGrid1_SortChanged);
            menuDelete.Click += new EventHandler(btnDelete_Click);
            SearchBar1.DoSearch += new EventHandler<SearchBarDoSearchEventArgs>(searchBar_DoSearch);
            SearchBar1.ClearSearch += new EventHandler(searchBar_ClearSearch);
            // Opens the report editor at 800 by 600 through the parent window's OpenNewMessage
            // function, with no postback.
            btnNewSite.NavigateUrl = "javascript:parent.OpenNewMessage(\""+WebPath.VirtualAppPath+"Client/frmCustomReport.aspx\", 800, 600);";
            // ASP.NET raises Load before postback event handlers, so on a postback Page_Load
            // builds the grid first and the handler then rebuilds it.
            this.Load += new System.EventHandler(this.Page_Load);
            base.OnInit(e);
        }
        #endregion
        #region GetUidsFunc
        private List<string> GetUidsFunc(string start, string end, bool all)
        {
            int virtualCount;
            long lastUpdate;
            // Fetches rows 0 to int.MaxValue, so the IDs follow the grid's current search and sort
            // order.
            List<string> uids = GetGridDataSource(sessionKey, out virtualCount, out lastUpdate, 0, int.MaxValue, CustomReportMetaData.GetLocalInstance())
                .Select(p => p.CustomReportID.ToString())
                .ToList();
            if (all) return uids;

            int startIndex = uids.IndexOf(start);
            int endIndex = uids.IndexOf(end);
            // A start or end ID that is no longer in the list, or a reversed pair, gives an empty
            // selection.
            if ((startIndex == -1) || (endIndex == -1) || (startIndex > endIndex)) return new List<string>();

            // The end row is left out. With IDs a,b,c,d, start b (index 1) and end d (index 3)
            // give GetRange(1, 2), that is b and c. Equal start and end give an empty list.
            return uids.GetRange(startIndex, endIndex - startIndex);
        }
        #endregion
        #region btnDelete_Click
        private void btnDelete_Click(object sender, EventArgs e)
        {
            Session.Remove("ConfigSiteSession_Settings"); // Clear site caching
        }
        #endregion
        #region Page_Load
        /// <summary>
        /// Loads the gridview
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected void Page_Load(object sender, EventArgs e)
        {
            string contactKey;
            // When the base class reports the panel was opened for a report key, that row starts
            // checked and the grid auto-selects it.
            if (IsPanelLoaded("CustomReports", out contactKey))
            {
                hgSites._actualCheckedRows.Add(contactKey);
                hgSites.UseAutoSelect = true;
            }
            // Load Preferences
            CustomReportMetaData mmd = CustomReportMetaData.GetLocalInstance();
            // The flag sits in ViewState, so stored report settings are cleared once when the
            // control first loads and kept across its postbacks.
            if (ViewState["CustomReports_InitialLoad"] == null)
            {
                Session.Remove("ConfigCustomReportSession_Settings");
                ViewState["CustomReports_InitialLoad"] = true;
            }
            // The skin path follows the page theme. For example, a theme Blue gives
            // VirtualSkinPath + Blue/Images/.
            mmd.SkinImages = WebPath.VirtualSkinPath + Page.Theme + @"/Images/";
            SearchBar1.TextBox.Text = mmd.SearchQuery;

            GenerateGrid(hgSites, false, sessionKey, mmd);
            contextMenu.CreateContext(this.hgSites, new EventHandler<MenuClickedEventArgs>(this.menuAction_Clicked), this.menuContactsActions);
            SectionHeader.InnerText = GlobalStrings.CustomReports;
        }
        #endregion
        #region btnRefresh_Click
        /// <summary>
        /// Initializes the grid on refresh click
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnRefresh_Click(object sender, EventArgs e)
        {
            CustomReportMetaData mmd = CustomReportMetaData.GetLocalInstance();
            GenerateGrid(true, mmd);
        }
        #endregion
        #region searchBar_ClearSearch
        private void searchBar_ClearSearch(object sender, EventArgs e)
        {
            CustomReportMetaData mmd = CustomReportMetaData.GetLocalInstance();
            // The query is reset before the rebuild, so the next build no longer filters by the
            // previous search.
            mmd.SearchQuery = "";
            hgSites.ClearInternalCheckedRows();
            GenerateGrid(true, mmd);
        }
        #endregion
        #region searchBar_DoSearch
        private void searchBar_DoSearch(object sender, SearchBarDoSearchEventArgs e)
        {
            CustomReportMetaData mmd = CustomReportMetaData.GetLocalInstance();
            // The new query goes into the shared metadata, and the grid is rebuilt with checks
            // cleared, because earlier checked rows may not be in the new results.
            mmd.SearchQuery = e.Query;
            GenerateGrid(true, mmd);
        }
        #endregion
        #region menuAction_Clicked
        /// <summary>
        /// Performs selected menu item action.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        protected void menuAction_Clicked(object sender, MenuClickedEventArgs args)
        {
            string CustomReportGuid = string.Empty;
            // Only the first checked row decides whether any action runs. With nothing checked,
            // the grid is just rebuilt and the click has no other effect.
            if (hgSites.CheckedRows.Count > 0)
                CustomReportGuid = hgSites.CheckedRows[0];
            if (CustomReportGuid.IsNullOrEmpty())
            {
                GenerateGrid(true, CustomReportMetaData.GetLocalInstance());
                return;
            }
            if (args != null && args.ClickedItem != null && args.ClickedItem.ID != null)
            {
                // IDs are compared trimmed and lower-cased, so menuDelete and MenuDelete both
                // match. Any other ID falls through with no action.
                string buttonID = (args.ClickedItem.ID ?? "").Trim().ToLowerInvariant();
                switch (buttonID)
                {
                    case "menudelete":
                        // Every checked ID goes to the confirmation dialog as one comma-separated
                        // list; for example, two rows give CRItems=id1,id2. The dialog opens at
                        // 400 by 160 when the page starts up after this postback.
                        string url = string.Format("SpawnHyperWindow(\"{0}Client/Modals/frmDeleteConfirmation.aspx?customreport=true&CRItems={1}\", 400, 160, null);", WebPath.VirtualAppPath, string.Join(",", hgSites.CheckedRows));
                        ScriptManager.RegisterStartupScript(Page, GetType(), "Delete", url, true);
                        break;
                }
            }
        }
        #endregion
        #region HyperGrid1_SortChanged
        /// <summary>
        /// Sort info changed.  Re-retrieve the data.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        private void HyperGrid1_SortChanged(object sender, EvbeDex.HyperControls.HyperGrid.SortChangedEventArgs args)
        {
            CustomReportMetaData mmd = CustomReportMetaData.GetLocalInstance();
            // A sort string such as "Name DESC" splits into field Name and order DESC. A string
            // with no space keeps the stored field and order, but the metadata is still saved.
            string[] sortArray = args.SortString.Split(' ');
            if (sortArray.Length >= 2)
            {
                mmd.SortField = sortArray[0];
                mmd.SortOrder = sortArray[1];
            }
            mmd.Save(mmd);
            GenerateGrid(true, mmd);
        }
        #endregion
        #region GenerateGrid
        /// <summary>
        /// Generates the grid.
        /// </summary>
        /// <param name="clearRows">True to clear previously checked rows.</param>
        public void GenerateGrid(bool clearRows, CustomReportMetaData mmd)
        {
            if (clearRows)
                hgSites.ClearInternalCheckedRows();
            // The static overload returns the grid it was given, so the field keeps pointing at
            // the same configured control.
            hgSites = GenerateGrid(hgSites, false, sessionKey, mmd);
        }
        #endregion
        #region GenerateGrid(static)
        public static EvbeDex.HyperControls.SuperHyperGrid GenerateGrid(SuperHyperGrid superHyperGrid, bool isCallback, string sessionKey, CustomReportMetaData mmd)
        {

            // This session flag is consumed once. The first build that sees it removes it and
            // drops checked rows, and later builds keep their selections.
            if (HttpContext.Current.Session["CustomReportsViewDeleteClicked"] != null)
            {
                HttpContext.Current.Session.Remove("CustomReportsViewDeleteClicked");
                superHyperGrid.ClearInternalCheckedRows();
            }
            CreateColumns(superHyperGrid, sessionKey, mmd);

            superHyperGrid.SortString = mmd.GetSortString();
            superHyperGrid.SessionKey = sessionKey;
            // Adding a type to a string uses the type's full name, which gives
            // SSWeb.Services.svcLocalGrid.GetData.
            superHyperGrid.WebService = typeof(SSWeb.Services.svcLocalGrid) + ".GetData";
            superHyperGrid.ShowHeader = false;

            superHyperGrid.EmptyPreviewUrl = WebPath.VirtualAppPath + "Client/frmEmptyPreviewOuter.aspx?type=customreports";
            superHyperGrid.DeleteKeyCallback = "DoDelete";

            // In a callback, only the settings are applied and StartRow is reset; no rows are
            // fetched or bound.
            if (isCallback)
            {
                superHyperGrid.StartRow = 0;
                return superHyperGrid;
            }

            // Binds a window of up to 125 rows around the visible row. VisibleRow 200 gives rows
            // 150 to 275, and VisibleRow 20 clamps to rows 0 to 95.
            int rowsAbove = superHyperGrid.VisibleRow - 50;
            int rowsBelow = superHyperGrid.VisibleRow + 75;
            if (rowsAbove < 0) rowsAbove = 0;

            int virtualCount;
            long lastUpdate;
            superHyperGrid.DataSource = GetGridDataSource(sessionKey, out virtualCount, out lastUpdate, rowsAbove, rowsBelow, mmd);
            // lastUpdate is the current UTC tick count, so the dirty key changes on every build.
            superHyperGrid.dirtyKey = lastUpdate.ToString();
            superHyperGrid.WebServiceKey = "CustomReportsView";
            superHyperGrid.StartRow = rowsAbove;
            // TotalRows is the count of all matching reports, not just of the bound window.
            superHyperGrid.TotalRows = virtualCount;
            superHyperGrid.DataBind();

            return superHyperGrid;
        }
        #endregion
        #region CreateColumns
        private static void CreateColumns(SuperHyperGrid superHyperGrid, string sessionKey, CustomReportMetaData mmd)
        {
            // Assigning a new list drops the columns of any earlier build, so repeated calls do
            // not add duplicate columns. The checkbox column keyed by CustomReportID always comes
            // first.
            superHyperGrid.Columns = new List<HGDataColumn> { new HGCheckBoxColumn("CustomReportID") };
            superHyperGrid.AddColumn(new HGDataColumn("Name", "") { CssClass = "BoldFirstMultiLine" });
            // The report ID fills {0} in the view URL, URL-encoded. The same column also drives
            // the preview pane.
            HGUrlColumn CustomReportIDColumn = new HGUrlColumn("CustomReportID", WebPath.VirtualAppPath + "Client/frmViewReports.aspx?ReportType=Custom&ReportId={0}") { UrlEncode = true};
            superHyperGrid.AddColumn(CustomReportIDColumn);
            superHyperGrid.PreviewUrlColumn = CustomReportIDColumn;
            superHyperGrid.PreviewPaneCallback = "NavPreviewPane";

            // Double-clicking a row uses the EditURL column with the client-side OpenSite
            // callback.
            HGUrlColumn editColumn = new HGUrlColumn("EditURL");
            superHyperGrid.AddColumn(editColumn);
            superHyperGrid.DoubleClickUrlColumn = editColumn;
            superHyperGrid.DoubleClickCallback = "OpenSite";
        }
        #endregion
        #region GetGridDataSource

        /// <summary>
        /// Returns one page of grid rows, and reports the total match count and a timestamp through
        /// the out parameters. A name starting with @ is looked up as a resource key. Items is the
        /// number of items in the report.
        /// </summary>
        public static List<CustomReportGridRow> GetGridDataSource(string sessionKey, out int virtualCount, out long lastUpdate, int startRow, int endRow, CustomReportMetaData mmd)
        {

            lastUpdate = DateTime.UtcNow.Ticks;
            var context = Authentication.ActiveAccount;
            // The method is static, so it cannot use the cached CurrentUser and looks the user up
            // again on every call.
            ConfigUser confUser = ConfigUser.GetOne(context.SiteID, context.Username, Authentication.IsImpersonating);

            List<CustomReport> allcustomreports = confUser.CustomReports.Where(s => (s.name.IndexOfInvariant(mmd.SearchQuery) != -1)).ToList();
            // Counted on the filtered list, so it covers every report whose name matches the
            // query, before sorting and paging.
            virtualCount = allcustomreports.Count();
                       
            // Rows of the filtered list are projected and sorted before paging runs. For
            // example, rows 50 to 175 give Skip(50).Take(125). A negative span would make Take
            // return nothing.
            return allcustomreports.Select(s => new CustomReportGridRow()
            {
                CustomReportID = s.guid,
                Name = s.name.StartsWith("@") ? s.name.GetGlobalResourceStringNoReplaceIfNotPresent() : s.name,
                Items = s.reportItems.Length,              
            }).AsQueryable().OrderBy(mmd.GetSortString()).Skip(startRow).Take(endRow - startRow).ToList();
        }
        #endregion
    }
}
