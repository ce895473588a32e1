/*
 * Creates or edits a named custom report owned by the current user and manages the report items
 * inside it. The report is found by a guid taken from view state or the query string. When there
 * is no guid, saving creates a new report and stores its guid in view state, so later postbacks
 * treat the page as edit mode. Page_Load rebuilds the items grid on every request. The add, edit
 * and delete handlers either change the report's item list and save the user, or open the item
 * editor page.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web.UI;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.V3;
using EvbeDex.Common;
using EvbeDex.Common.Utilities;
using EvbeDex.HyperControls;
using EvbeDex.Web;
using EvbeDex.Web.HttpHandlers;
using EvbeDex.Web.WebControls;
using SSWeb.HelperClasses;
using SSWeb.HelperClasses.Files;
using SSWeb.HelperClasses.Licensing;

namespace SSWeb.Client
{
    public partial class frmCustomReport : CustomPage
    {
        #region Variables
        /// <summary>
        /// View state takes priority over the query string. That way, a guid created by
        /// SaveCustomReport during a postback persists even though the query string still has none.
        /// </summary>
        private string Guid
        {
            get { return ViewState["EditGuid"] as string ?? Request.QueryString["guid"]; }
            set { ViewState["EditGuid"] = value; }
        }

        private bool IsEditMode
        {
            get { return Guid.HasValue(); }
        }

        private CustomReport _workingCustomReport;
        /// <summary>
        /// Loaded lazily once per request. It stays null when the guid matches none of the user's
        /// reports, which GenerateGrid and Page_Load both check for.
        /// </summary>
        private CustomReport WorkingCustomReport
        {
            get { return _workingCustomReport ?? (_workingCustomReport = GetCustomReport(Guid)); }
        }
        #endregion

        #region Event Handlers
        protected override void OnInit(EventArgs e)
        {
            Load += Page_Load;
            btnAdd.Click += btnAdd_Click;
            btnSave.Click += btnSave_Click;
            btnDelete.Click += btnDelete_Click;
            btnEdit.Click += btnEdit_Click;
            RefreshGridLink.Click += RefreshGridLink_Click;
            base.OnInit(e);
        }

        private void RefreshGridLink_Click(object sender, EventArgs e)
        {
            GenerateGrid();
        }
        #endregion
        #region Page Events

        protected void Page_Load(object sender, EventArgs e)
        {
            // Without enterprise functionality the page redirects to Default.aspx.
            // Response.Redirect with one argument also ends the response, so nothing below it
            // runs.
            if (!LicensingHelper.HasEnterpriseFunctionality)
                Response.Redirect(WebPath.VirtualAppPath + "Default.aspx");

            Title = GlobalStrings.CustomReport;
            CommonCssHandler.RegisterCommonCssFile(this, "Popup/");

            TabStrip.Options.TabChanged = "TabChanged";

            GenerateGrid();
            contextMenuCustomReport.CreateContext(HyperGrid1, null, btnEdit, btnDelete);

            // The name box is filled only on the first request, in edit mode, with an existing
            // report, so the user's edits survive postbacks.
            if (IsPostBack || !IsEditMode || WorkingCustomReport == null)
                return;
            SetValues();
        }
        #endregion
        #region Methods
        private void SetValues()
        {
            // A name starting with @ is a resource key and is shown as its resource text. Any
            // other name is shown as stored.
            txtName.Text = (WorkingCustomReport.name.StartsWith("@")) ? ResourceManager.GetGlobalResourceStringNoReplaceIfNotPresent(WorkingCustomReport.name) : WorkingCustomReport.name;
        }
        #endregion

        #region Private Methods
        private void btnEdit_Click(object sender, EventArgs e)
        {
            // Only the first checked row is opened for editing. With nothing checked, the page
            // switches to the second tab and rebuilds the grid.
            if (HyperGrid1.CheckedRows.Count > 0)
            {
                string url = string.Format("{0}Client/frmCustomReportItem.aspx?edit=true&id={1}&guid={2}&updateLeft=false", WebPath.VirtualAppPath, HyperGrid1.CheckedRows[0], WorkingCustomReport.guid);
                Response.Redirect(url);
            }
            else
            {
                TabStrip.SelectedIndex = 1;
                GenerateGrid();
            }
        }

        private void btnDelete_Click(object sender, EventArgs e)
        {
            // Each checked guid is filtered out of the report, and the user is saved once per
            // item. The grid is then rebuilt from the updated list.
            foreach (string item in HyperGrid1.CheckedRows)
                DeleteReportItem(item);
            GenerateGrid();

        }

        private void DeleteReportItem(string guid)
        {
            WorkingCustomReport.reportItems = WorkingCustomReport.reportItems.Where(reportItem => reportItem.guid != guid).ToArray();
            CurrentUser.Save();
        }

        private void btnAdd_Click(object sender, EventArgs e)
        {
            // The grid is rebuilt before validation so that it still appears when validation fails
            // and the handler returns early.
            GenerateGrid();
            if (!ValidateSettings())
                return;

            // Saving first ensures the report exists and has a guid, which the item editor url
            // needs. The script passes that url to SpawnHyperWindow together with refreshGrid.
            if (!SaveCustomReport())
                return;
            string url = string.Format("{0}Client/frmCustomReportItem.aspx?guid={1}&updateLeft=false", WebPath.VirtualAppPath, WorkingCustomReport.guid);
            ScriptManager.RegisterStartupScript(this, GetType(), "spawnhyperwindow", "SpawnHyperWindow('" + XSSHelper.SanitizeForScript(url) + "',500,350,refreshGrid);", true);
        }

        private void btnSave_Click(object sender, EventArgs e)
        {
            if (!ValidateSettings())
                return;

            // A successful save closes the window. A failed save in edit mode rebuilds the grid so
            // its items stay listed next to the error.
            if (SaveCustomReport())
                ScriptManager.RegisterStartupScript(this, GetType(), "closeup", "DoPopupWindowClose();", true);
            else if (IsEditMode)
                GenerateGrid();
        }

        private void GenerateGrid()
        {
            var reportRequests = new CustomReportRequest[0];
            // Without a working report, the grid binds an empty list. Cloning gives the loop its
            // own array of the report's items.
            if (WorkingCustomReport != null)
                reportRequests = (CustomReportRequest[])WorkingCustomReport.reportItems.Clone();

            var items = new List<GridItem>();
            foreach (var reportItem in reportRequests)
            {
                var report = ConfigFileLoader.ReportConfig.ReportItems.Values.FirstOrDefault(p => p.ReportID.EqualsInvariant(reportItem.reportId));
                // Items whose report id has no entry in the report configuration are left out of
                // the grid.
                if (report == null)
                    continue;

                var reportName = ResourceManager.GetGlobalResourceString(report.TitleResourceName);
                // Report ids beginning with int_ get the DataMining label, a colon and a space
                // placed before their title.
                if (report.ReportID.StartsWithInvariant("int_"))
                    reportName = GlobalStrings.DataMining + ": " + reportName;

                var name = reportItem.friendlyName;
                // A friendly name that is blank or only whitespace falls back to the report's
                // title.
                if (!name.HasValueTrimmed())
                    name = reportName;

                // The Edit url passes the item guid as id and the report guid as both guid and
                // PageSrc.
                items.Add(new GridItem
                {
                    Name = name,
                    ID = reportItem.guid,
                    Edit = string.Format("{0}Client/frmCustomReportItem.aspx?edit=true&id={1}&guid={2}&PageSrc={2}", WebPath.VirtualAppPath, reportItem.guid, WorkingCustomReport.guid),
                    ReportName = reportName,
                    DateRange = ResourceManager.GetGlobalResourceString("@DateRange_" + reportItem.dateRangeType)
                });
            }

            HyperGrid1.Columns = new List<HGDataColumn>
            {
                new HGUrlColumn("Edit"),
                new HGCheckBoxColumn("ID"),
                new HGDataColumn("Name", GlobalStrings.Name),
                new HGDataColumn("ReportName", GlobalStrings.ReportItem),
                new HGDataColumn("DateRange", GlobalStrings.DateRange){ HorizontalAlign = System.Web.UI.WebControls.HorizontalAlign.Center}
            };
            // Double-clicking a row uses the Edit url from the first column, passed to the
            // DoubleClick client callback.
            HyperGrid1.DoubleClickUrlColumn = ((HGUrlColumn)HyperGrid1.Columns[0]);
            HyperGrid1.DoubleClickCallback = "DoubleClick";
            HyperGrid1.DataSource = items;
            HyperGrid1.DataBind();
        }

        [SmartAssembly.Attributes.DoNotObfuscateType]
        private class GridItem
        {
            public string Name { get; set; }
            public string ID { get; set; }
            public string Edit { get; set; }
            public string ReportName { get; set; }
            public string DateRange { get; set; }
        }

        /// <summary>
        /// Check that the fields aren't blank.
        /// </summary>
        private bool CheckInput()
        {
            // Any earlier message is cleared first so a passing check leaves no stale error. A
            // name made only of spaces counts as empty.
            ResultFailure = "";
            if (txtName.Text.Trim().Length == 0)
            {
                ResultFailure = GlobalStrings.Error_Custom_EmptyName;
                return false;
            }
            return true;
        }

        /// <summary>
        /// Find the working custom report
        /// </summary>
        private CustomReport GetCustomReport(string guid)
        {
            // Copies the user's reports into a list and returns the first one with a matching
            // guid, or null when none matches.
            return new List<CustomReport>(CurrentUser.CustomReports).FirstOrDefault(reportItem => reportItem.guid == guid);
        }

        private bool SaveCustomReport()
        {
            if (!CheckInput())
                return false;

            if (IsEditMode)
            {
                SetCustomReportValues(WorkingCustomReport);
                CurrentUser.Save();
            }
            else
            {
                // The new guid is 32 hex digits without dashes. Storing it in Guid switches later
                // requests to edit mode, and setting _workingCustomReport lets callers use the new
                // report at once.
                var guid = System.Guid.NewGuid().ToString().Replace("-", "");
                Guid = guid;
                var newReport = new CustomReport();
                SetCustomReportValues(newReport);
                newReport.guid = guid;
                CurrentUser.CustomReports.Add(newReport);
                CurrentUser.Save();
                _workingCustomReport = newReport;
            }
            return true;
        }

        /// <summary>
        /// Set the settings on the report
        /// </summary>
        private void SetCustomReportValues(CustomReport customReport)
        {
            customReport.name = txtName.Text;
        }
        #endregion
    }
}
