/*
 * Lists the current user's custom reports in a grid showing each report's name and item count. The
 * grid sorts by name, deletes checked reports and links each row to the report editor. Columns are
 * rebuilt on every request, and data is bound on first load and again after a sort or delete.
 * After a delete or a save, the parent frame's menu section is reloaded.
 */
namespace SSWeb.Client
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Web.UI;

    using RalveLia.Config;
    using EvbeDex.HyperControls;
    using EvbeDex.Web.Controls;

    using SSWeb.HelperClasses;

    public class frmCustomReports : CustomPage
    {
        protected ButtonBarIcon NewButton;
        protected ButtonBarEditIcon EditButton;
        protected ButtonBarDeleteIcon DeleteButton;
        protected UpdatePanel GridUpdatePanel;
        protected HyperGrid HyperGrid1;

        private void HyperGrid1OnSortChanged(object sender, HyperGrid.SortChangedEventArgs args)
        {
            BindGrid();
        }

        /// <summary>
        /// Each checked row ID is a report guid. The grid is rebound and the parent menu reloaded
        /// once after all deletions, whether or not each deletion succeeded.
        /// </summary>
        private void DeleteButtonOnClick(object sender, EventArgs eventArgs)
        {
            foreach (string id in HyperGrid1.CheckedRows)
            {
                DeleteCustomReport(id);
            }

            BindGrid();
            ScriptManager.RegisterStartupScript(this, GetType(), "refreshTree", "if(parent.UpdateSection) parent.UpdateSection('reload');", true);
        }

        /// <summary>
        /// Copies the user's reports, leaving out any whose guid matches. It returns false without
        /// saving if nothing matched or anything threw. For example, with three reports and one
        /// match, the remaining two are saved and it returns true.
        /// </summary>
        private bool DeleteCustomReport(string ReportId)
        {
            List<CustomReport> oldReports;
            List<CustomReport> reports;

            try
            {
                oldReports = new List<CustomReport>(CurrentUser.CustomReports);
                reports = new List<CustomReport>();

                foreach (CustomReport c in oldReports)
                {
                    if (c.guid != ReportId) reports.Add(c);
                }
                if (oldReports.Count == reports.Count) return false;
                CurrentUser.CustomReports = reports;
                CurrentUser.Save();
            }
            catch
            {
                return false;
            }

            return true;
        }

        private void NewButtonOnClick(object sender, EventArgs eventArgs)
        {
            Response.Redirect(EvbeDex.Web.WebPath.VirtualAppPath + "Client/frmCustomReport.aspx");
        }

        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);

            // Handlers are attached on every request, after base.OnInit, so postback events raised
            // by these controls reach them.
            NewButton.Click += this.NewButtonOnClick;
            DeleteButton.Click += this.DeleteButtonOnClick;
            HyperGrid1.SortChanged += this.HyperGrid1OnSortChanged;
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            Title = GlobalStrings.CustomReports;

            // SetupGrid clears and re-adds the columns on every load. On postbacks the data is
            // bound by the sort and delete handlers instead.
            SetupGrid();

            if (!IsPostBack)
            {
                BindGrid();
            }

            // Any value of the saved parameter reloads the parent's menu section.
            if (Request.QueryString["saved"] != null)
            {
                ScriptManager.RegisterStartupScript(Page, GetType(), "ReloadMenu", "parent.UpdateSection('reload');", true);
            }
        }

        private void BindGrid()
        {
            HyperGrid1.SortDownImg = SkinImages + "Misc/down.gif";
            HyperGrid1.SortUpImg = SkinImages + "Misc/up.gif";
            var reports = new List<CustomReport>(CurrentUser.CustomReports);
            // ReportItems is the length of each report's reportItems array.
            var data = reports.Select(c => new
            {
                ID = c.guid,
                DisplayName = c.name,
                ReportItems = c.reportItems.Length
            });

            // An empty sort defaults to name ascending; any sort string other than the two cases
            // below keeps the stored order.
            if (HyperGrid1.SortString.IsNullOrEmpty())
            {
                HyperGrid1.SortString = "displayname asc";
            }
            switch (HyperGrid1.SortString.ToLowerInvariant())
            {
                case "displayname asc":
                    data = data.OrderBy(i => i.DisplayName);
                    break;
                case "displayname desc":
                    data = data.OrderByDescending(i => i.DisplayName);
                    break;
            }

            // Now Bind the Grid
            HyperGrid1.DataSource = data;
            HyperGrid1.DataBind();
        }

        private void SetupGrid()
        {
            HyperGrid1.Columns.Clear();
            HyperGrid1.AddColumn(new HGCheckBoxColumn("ID"));
            HyperGrid1.AddColumn(new HGDataColumn("DisplayName", GlobalStrings.Name)).EnableSorting("displayname asc", "displayname desc");
            HyperGrid1.AddColumn(new HGNumberColumn("ReportItems", GlobalStrings.ReportItems));
            HyperGrid1.AddColumn(new HGUrlColumn("ID", "frmCustomReport.aspx?guid={0}"));
            // The last column added is the URL column, so double-clicking a row opens
            // frmCustomReport.aspx with that row's guid. The Edit button does the same for the
            // selected row.
            HyperGrid1.DoubleClickUrlColumn = (HGUrlColumn)HyperGrid1.LastColumn;
            EditButton.ClientSideScriptOnClick = HyperGrid1.ClientID + ".DoubleClick(" + HyperGrid1.ClientID + ".selected);";
        }
    }
}
