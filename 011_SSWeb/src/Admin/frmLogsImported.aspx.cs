/*
 * Shows the import history of log files for one site as a sortable, paged grid. Before each
 * rebuild it checks whether the site's move, reimport or reprocessing has changed state on its
 * server. OnInit wires the refresh button, the grid sort and the pager events, and each of them,
 * like the first non-postback load, ends in GenerateGrid. GenerateGrid polls the remote SiteList
 * service when the site is busy, runs site_import_history on the site's service, keeps only the
 * current page's rows and binds them. The sort string and a saved page number live in ViewState,
 * so they survive postbacks.
 */
using System;
using System.Collections.Generic;
using System.Data;
using SSWeb.HelperClasses;
using SSWeb.HelperClasses.Utility;
using Log = RalveLia.Config.Utility.Logging.Log;
using static SSWeb.HelperClasses.Strings.Admin;
using RalveLia.Config;
using RalveLia.Config.Remoting.Interfaces; using RalveLia.Config.Remoting.POCO;
using System.Web.UI;
using System.Web.UI.WebControls;
using EvbeDex.HyperControls;
using System.Linq;
using System.Linq.Dynamic.Core;
using System.Runtime.Remoting;

namespace SSWeb.Admin
{
    public partial class frmLogsImported : CustomPage
    {
        /// <summary>
        /// Column names that IsValidSortString accepts. They match the LogInfoData properties and
        /// the grid's AutoSort keys, so a sort string built from them works both in the SQL ORDER
        /// BY and in the Dynamic LINQ OrderBy.
        /// </summary>
        private static readonly string[] SortableColumns = { "FileName", "LastTimeStamp", "RowsProcessed", "RowsSkipped" };

        /// <summary>
        /// One grid row. The property names must match the field names given to the HGDataColumns
        /// in GenerateGrid for the grid to bind them.
        /// </summary>
        protected class LogInfoData
        {
            public string FileName { get; set; }
            /// <summary>
            /// Null when the history row holds a zero timestamp, so the grid shows no date instead
            /// of the file-time epoch.
            /// </summary>
            public DateTime? LastTimeStamp { get; set; }
            public Int64 RowsProcessed { get; set; }
            public Int64 RowsSkipped { get; set; }

        }

        /// <summary>
        /// The current sort, kept in ViewState across postbacks. Until the grid reports a sort, it
        /// defaults to newest timestamp first, and only the SortChanged handler sets it.
        /// </summary>
        private string SortString
        {
            get
            {
                return (ViewState["SiteSortStringLI"] as string) ?? "LastTimeStamp desc";
            }
            set
            {
                ViewState["SiteSortStringLI"] = value;
            }
        }

        /// <summary>
        /// Page number kept in ViewState. It reads 0 when nothing is stored, is reset to 0 on the
        /// first load, and is the starting offset of the row counter in GenerateGrid.
        /// </summary>
        private int SavedPageNum
        {
            get
            {
                if (ViewState["LastSiteSavedPageNum"] != null)
                    return (int)ViewState["LastSiteSavedPageNum"];
                return 0;
            }
            set
            {
                ViewState["LastSiteSavedPageNum"] = value;
            }
        }
        private int SiteID
        {
            // frmSites opens this page for a site with ?SiteID=; a system admin has no site of his own.
            get { return Request.QueryInt("SiteID") ?? CurrentSite.ID; }
        }
        /// <summary>
        /// Handlers are attached before base.OnInit, so they are in place before the page's load
        /// and control events run.
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            Load += Page_Load;
            btnRefresh.Click += btnRefresh_Click;
            HyperGrid1.SortChanged += HyperGrid1_SortChanged;
            HyperPager1.PageChanged += HyperPager1_PageChanged;

            base.OnInit(e);
        }
        /// <summary>
        /// Builds the grid only on the first request. On a postback, the refresh, sort or page
        /// handler that fired rebuilds it, so building here as well would query the service twice.
        /// </summary>
        protected void Page_Load(object sender, System.EventArgs e)
        {
            ShowGridFooter = true;
            ShowSearchRow = false;
            if (!IsPostBack)
            {
                SavedPageNum = 0;
                HyperPager1.CurrentPageIndex = SavedPageNum;
                GenerateGrid();
            }
        }

        void btnRefresh_Click(object sender, EventArgs e)
        {
            GenerateGrid();
        }

        /// <summary>
        /// The new sort is stored before the rebuild, because GenerateGrid reads SortString both
        /// for the SQL and for the in-memory ordering.
        /// </summary>
        private void HyperGrid1_SortChanged(object sender, HyperGrid.SortChangedEventArgs args)
        {
            SortString = args.SortString;
            GenerateGrid();
        }
        /// <summary>
        /// Rebuilds from the pager's CurrentPageIndex; the event arguments are not read.
        /// </summary>
        private void HyperPager1_PageChanged(object sender, HyperPager.PageChangedEventArgs args)
        {
            GenerateGrid();
        }

        /// <summary>
        /// Accepts a comma-separated list whose parts are each a SortableColumns name (any case),
        /// optionally followed by asc, desc, ascending or descending. "RowsSkipped desc, FileName"
        /// passes, while "FileName desc x" (three words), "Size" (unknown column) and "FileName,"
        /// (empty last part) fail. Only a string that passes here is appended to the ORDER BY of
        /// the history query.
        /// </summary>
        private static bool IsValidSortString(string sort)
        {
            if (string.IsNullOrEmpty(sort))
                return false;
            foreach (string part in sort.Split(','))
            {
                string[] words = part.Trim().Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
                if (words.Length == 0 || words.Length > 2)
                    return false;
                if (!SortableColumns.Contains(words[0], StringComparer.OrdinalIgnoreCase))
                    return false;
                if (words.Length == 2 &&
                    !words[1].Equals("asc", StringComparison.OrdinalIgnoreCase) &&
                    !words[1].Equals("desc", StringComparison.OrdinalIgnoreCase) &&
                    !words[1].Equals("ascending", StringComparison.OrdinalIgnoreCase) &&
                    !words[1].Equals("descending", StringComparison.OrdinalIgnoreCase))
                    return false;
            }
            return true;
        }

        /// <summary>
        /// Rebuilds the whole grid: columns, site-state polling, history query, paging and binding.
        /// It returns without binding when the history query fails.
        /// </summary>
        private void GenerateGrid()
        {
            HyperGrid1.SortDownImg = SkinImages + "Misc/down.gif";
            HyperGrid1.SortUpImg = SkinImages + "Misc/up.gif";
            HyperGrid1.Columns = new List<HGDataColumn>
            {
                new HGDataColumn("FileName", GlobalStrings.FileName) {AutoSort = "FileName", HorizontalAlign = HorizontalAlign.Left},
                new HGDateTimeColumn("LastTimeStamp", GlobalStrings.LastTimeStampFormatted, true) {AutoSort = "LastTimeStamp", HorizontalAlign = HorizontalAlign.Center},
                new HGNumberColumn("RowsProcessed", GlobalStrings.RowsProcessed) {AutoSort = "RowsProcessed", HorizontalAlign = HorizontalAlign.Center},
                new HGNumberColumn("RowsSkipped", GlobalStrings.RowsSkipped) {AutoSort = "RowsSkipped", HorizontalAlign = HorizontalAlign.Center},
            };

            ConfigSettings appsettings = RalveLia.Config.AppConfigFile.Settings;
            // A RowsPerPage of 0 in the app settings gives 20 rows per page.
            int pageRecs = (appsettings.RowsPerPage == 0) ? 20 : appsettings.RowsPerPage;
            var csiteconfig = ConfigSiteSettings.GetOne(SiteID);

            // Only a site that is moving gets the remote check that can finish the move locally. A
            // null CurrentAction would throw here.
            if (csiteconfig.CurrentAction.ToLower() == "moving")
            {
                var csite = ConfigSite.GetOne(csiteconfig.SiteID);
                var cserver = ConfigServer.GetOne(csiteconfig.ServerID);
                // Creating the remoting proxy for the SiteList endpoint on TCP port 50003 does not
                // contact the server; connection failures surface at the first call inside the
                // try.
                ISiteList server = (ISiteList)Activator.GetObject(typeof(ISiteList), string.Format("tcp://{0}:50003/SiteList", cserver.IP));
                try
                {
                    var res = server.QueryStatusForSite(cserver.ServiceKey, csiteconfig.SiteID);
                    // A reply for a different site is ignored and leaves the local record
                    // unchanged.
                    if (res.SiteID == csiteconfig.SiteID)
                    {
                        Log.Move.Add("Site " + csiteconfig.DomainName + " is moving.  Remote status is " + res.Status + ":" + res.MoveStatus);
                        // An empty remote status means the move has finished. The local record is
                        // then switched to the destination: ServerID, log path and log locations
                        // take the Move values, and the Move fields are cleared.
                        if (res.Status == "")
                        {
                            csiteconfig.MoveStatus = res.MoveStatus;
                            csiteconfig.CurrentAction = res.Status;
                            csiteconfig.MoveDestIP = "";
                            csiteconfig.ServerID = csiteconfig.MoveServerID;
                            csiteconfig.MoveServerID = 0;

                            // Swap paths
                            csiteconfig.SmarterLogPath = csiteconfig.MoveSmarterLogPath;
                            csiteconfig.MoveSmarterLogPath = "";
                            // The locations are copied into a new list before MoveLogLocations is
                            // cleared, so clearing does not empty LogLocations. With no move
                            // locations, the old ones are kept.
                            if (csiteconfig.MoveLogLocations.Count > 0)
                                csiteconfig.LogLocations = new List<ConfigLogLocation>(csiteconfig.MoveLogLocations);
                            csiteconfig.MoveLogLocations.Clear();

                            // The site settings are saved first, then the site record gets the
                            // same ServerID, and only then is the service told to reload this
                            // site.
                            csiteconfig.Save();
                            csite.ServerID = csiteconfig.ServerID;
                            csite.Save();
                            ServiceCommunication.UpdateOneSite(csite.ID);
                            // The history grid below is still built and shown with this message.
                            ErrorText = PageString("WaitForMoveToFinish");
                        }
                        else
                        {
                            // Still in progress, so only the status text is refreshed and saved.
                            csiteconfig.CurrentAction = res.Status;
                            csiteconfig.MoveStatus = res.MoveStatus;
                            csiteconfig.Save();
                        }
                    }
                }
                catch (Exception rex)
                {
                    // A failed status check is logged and not rethrown, so the history still loads
                    // with the stored state.
                    Log.SSWeb.AddException(rex);
                }
            }
            else if (csiteconfig.CurrentAction.EqualsInvariant("reimporting") ||
                     csiteconfig.CurrentAction.EqualsInvariant("reprocessing") ||
                     csiteconfig.CurrentAction.EqualsInvariant("reprocessing2"))
            {
                // For a reimport or reprocessing, the server's reported status simply replaces
                // CurrentAction.
                var cserver = ConfigServer.GetOne(csiteconfig.ServerID);
                ISiteList server = (ISiteList)Activator.GetObject(typeof(ISiteList), string.Format("tcp://{0}:50003/SiteList", cserver.IP));
                try
                {
                    var res = server.QueryStatusForSite(cserver.ServiceKey, csiteconfig.SiteID);
                    if (res.SiteID == csiteconfig.SiteID)
                    {
                        csiteconfig.CurrentAction = res.Status;
                        csiteconfig.Save();
                    }
                }
                catch (Exception rex)
                {
                    Log.SSWeb.AddException(rex);
                }

            }
            // The default order is file name, descending, and a valid SortString replaces it.
            // Either one sorts the full history before paging, so each page is a slice of the
            // sorted set.
            string sqlToRun = "select * from site_import_history(" + SiteID + ") order by filename desc";
            if (SortString != "" && IsValidSortString(SortString))
            {
                sqlToRun = "select * from site_import_history(" + SiteID + ") order by " + SortString;
            }
            DataTable histTable;
            try
            {
                // A failure here shows a service-contact error and returns before the grid is
                // bound.
                histTable = ServiceCommunication.ExecuteQueryOnSite(SiteID.ToString(), sqlToRun).TableData;
            }
            catch
            {
                ErrorText = PageString("Error_FailedToContactService");
                return;
            }

            // Setup paging
            int TableRows = histTable.Rows.Count;
            HyperPager1.HyperGridControl = HyperGrid1.ClientID;            
            // The pager gets the page size and the total row count to work out its page range.
            HyperPager1.SetupPageLimits(pageRecs, TableRows);

            // Row counter for paging; with SavedPageNum at 0 it equals the row's index in the
            // result. A row is kept when its index is in [CurrentPageIndex*pageRecs,
            // (CurrentPageIndex+1)*pageRecs-1]. With 20 rows per page and page index 2, rows 40 to
            // 59 are kept.
            int FileNumber = SavedPageNum * pageRecs;
            var loginfoList = new List<LogInfoData>();
            foreach (DataRow row in histTable.Rows)
            {
                if (FileNumber < ((HyperPager1.CurrentPageIndex + 1) * pageRecs) &&
                    FileNumber > ((HyperPager1.CurrentPageIndex * pageRecs) - 1))
                {
                    // LastTimeStamp is a Windows file time in 100-nanosecond ticks since 1601 UTC,
                    // shown in server local time. The cast needs the column to hold a 64-bit
                    // integer.
                    Int64 lts = (Int64)row["LastTimeStamp"];
                    loginfoList.Add(new LogInfoData
                        {
                            FileName = row["FileName"].ToString(),
                            LastTimeStamp = (lts != 0) ? (DateTime?) DateTime.FromFileTimeUtc(lts).ToLocalTime() : null,
                            RowsProcessed = Convert.ToInt64(row["RowsProcessed"]),
                            RowsSkipped = Convert.ToInt64(row["RowsSkipped"]),
                        });
                }
                // Incremented for every row, kept or not, so the window test counts positions in
                // the whole result.
                FileNumber++;
            }

            // Sorting

            HyperGrid1.SortString = SortString;
            // The kept page is ordered again in memory with Dynamic LINQ, using the same
            // SortString parsed against LogInfoData property names.
            HyperGrid1.DataSource = loginfoList.AsQueryable().OrderBy(SortString);

            HyperGrid1.DataBind();
        }
    }
}
