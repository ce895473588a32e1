/*
 * Edits one item of a custom report: the report chosen from the report menu, its display name,
 * date range, row count and filter set. Page_Load fills the four lists on the first request and
 * selects the values of the edited item, or a new item's defaults. btnSave_Click appends a new
 * item or changes the matched one, saves through CurrentUser and leaves the page by Close.
 */
using System;
using System.Linq;
using System.Web.UI;
using System.Web.UI.WebControls;
using EvbeDex.Common;
using EvbeDex.Common.Utilities;
using EvbeDex.HyperControls;
using EvbeDex.Web.Controls;
using RalveLia.Config.V3;
using SSWeb.HelperClasses;

namespace SSWeb.Client
{
    /// <summary>
    /// Adds an item to a custom report (guid=the report) or edits one (edit=true&amp;id=the item): the
    /// report item of the report menu, its name, date range, rows and filter set. Opened from the custom
    /// report page as a popup to add, and in its place to edit.
    /// </summary>
    public class frmCustomReportItem : CustomPage
    {
        protected ButtonBarIcon btnSave;
        protected ButtonBarIcon btnCancel;
        protected SettingsContainer SettingsContainer1;
        protected DropDownSetting ddReport;
        protected TextSetting txtName;
        protected DropDownSetting lstDateRange;
        protected DropDownSetting lstRows;
        protected DropDownSetting lstFilterSet;

        private static readonly ReportRequestDateRangeOption[] DateRanges =
        {
            ReportRequestDateRangeOption.Today, ReportRequestDateRangeOption.Yesterday, ReportRequestDateRangeOption.Last7Days, ReportRequestDateRangeOption.Last30Days,
            ReportRequestDateRangeOption.WeekToDate, ReportRequestDateRangeOption.MonthToDate, ReportRequestDateRangeOption.QuarterToDate, ReportRequestDateRangeOption.YearToDate,
            ReportRequestDateRangeOption.LastWeek, ReportRequestDateRangeOption.LastMonth, ReportRequestDateRangeOption.LastQuarter, ReportRequestDateRangeOption.LastYear
        };

        private CustomReport WorkingCustomReport
        {
            // Looked up again on every read from the guid in the query string; a missing guid is
            // passed as an empty string rather than null.
            get { return GetCustomReport(Request.QueryString["guid"] ?? ""); }
        }

        /// <summary>
        /// The item edited; null when one is added
        /// </summary>
        private CustomReportRequest WorkingItem
        {
            // Matches the query string id against each item's guid. It yields null when the report
            // is missing or no item matches, and that null is how adding is told apart from
            // editing.
            get { return WorkingCustomReport?.reportItems.FirstOrDefault(i => i.guid == Request.QueryString["id"]); }
        }

        protected override void OnInit(EventArgs e)
        {
            Load += Page_Load;
            btnSave.Click += btnSave_Click;
            btnCancel.Click += btnCancel_Click;
            base.OnInit(e);
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            Title = GlobalStrings.CustomReport;
            // Without the report nothing can be shown or saved, so the page reports the failure,
            // hides Save and stops before filling any list.
            if (WorkingCustomReport == null)
            {
                ResultFailure = GlobalStrings.NoReport;
                btnSave.Visible = false;
                return;
            }
            // The lists are filled and preset only on the first request, so a postback keeps the
            // user's choices instead of reapplying the saved values.
            if (IsPostBack)
                return;

            // Each report menu item becomes one entry, shown as section name, colon and item name,
            // with the item's reportId as its value.
            foreach (ReportMenuSection section in Global.ReportMenuFile.ReportSections)
                foreach (ReportMenuFileItem item in section.reportItems)
                    ddReport.Items.Add(new ListItem(section.name + ": " + item.name, item.reportId));
            foreach (ReportRequestDateRangeOption range in DateRanges)
                lstDateRange.Items.Add(new ListItem(ResourceManager.GetGlobalResourceString("@DateRange_" + range), range.ToString()));
            // Each comma-separated row option becomes an entry whose value is the trimmed number,
            // and "0" is shown as the All text: "10, 25,0" gives 10, 25 and All with values 10, 25
            // and 0.
            foreach (string rows in AppConfigFile.Settings.RowOptionsList.Split(','))
                lstRows.Items.Add(new ListItem(rows.Trim() == "0" ? GlobalStrings.All : rows.Trim(), rows.Trim()));
            // The None entry has an empty value, which is saved as the item's filterSetGuid when
            // no filter set is chosen.
            lstFilterSet.Items.Add(new ListItem(GlobalStrings.None, ""));
            foreach (FilterSet filterSet in CurrentUser.filterSets.OrderBy(f => f.name))
                lstFilterSet.Items.Add(new ListItem(filterSet.name, filterSet.guid));

            // A new item starts from the user's default row count and the report's default date
            // range; its report, name and filter set are not set here.
            CustomReportRequest edited = WorkingItem ?? new CustomReportRequest { rowCount = CurrentUser.DefaultRowCount, dateRangeType = WorkingCustomReport.defaultDateRange };
            SetListValue(ddReport.DropDownList, edited.reportId);
            txtName.Text = edited.friendlyName;
            SetListValue(lstDateRange.DropDownList, edited.dateRangeType.ToString());
            SetListValue(lstRows.DropDownList, edited.rowCount.ToString());
            SetListValue(lstFilterSet.DropDownList, edited.filterSetGuid);
        }

        private void btnSave_Click(object sender, EventArgs e)
        {
            CustomReport customReport = WorkingCustomReport;
            CustomReportRequest item = WorkingItem;
            // No matching item means adding. The new item takes the next order, e.g. 3 for a
            // report with three items, and is appended by building a new array.
            if (item == null)
            {
                item = new CustomReportRequest { order = customReport.reportItems.Length };
                customReport.reportItems = customReport.reportItems.Concat(new[] { item }).ToArray();
            }
            // Its ReportID is stored, and its title resource becomes the name when the name box is
            // blank or holds only spaces.
            ReportItem reportItem = Global.ReportConfig.GetReportItem(ddReport.SelectedValue);
            item.reportId = reportItem.ReportID;
            item.friendlyName = txtName.Text.Trim().Length > 0 ? txtName.Text.Trim() : ResourceManager.GetGlobalResourceString(reportItem.TitleResourceName);
            item.dateRangeType = (ReportRequestDateRangeOption)Enum.Parse(typeof(ReportRequestDateRangeOption), lstDateRange.SelectedValue);
            item.rowCount = lstRows.SelectedValueInt;
            item.filterSetGuid = lstFilterSet.SelectedValue;
            CurrentUser.Save();
            Close();
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            Close();
        }

        /// <summary>
        /// Back to the custom report when edited in its place; the popup closes (refreshing its grid) when
        /// opened to add.
        /// </summary>
        private void Close()
        {
            // Only the presence of the edit parameter matters; its value is not checked.
            if (Request.QueryString["edit"] != null)
                Response.Redirect(string.Format("{0}Client/frmCustomReport.aspx?guid={1}", VPath, WorkingCustomReport.guid));
            else
                ScriptManager.RegisterStartupScript(this, GetType(), "close", "ClosePopup();", true);
        }
    }
}
