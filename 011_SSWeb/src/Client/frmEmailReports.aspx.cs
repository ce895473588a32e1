/*
 * Lists the current user's scheduled email reports in a sortable grid and lets the user delete
 * them or mark them for immediate sending. OnInit wires the grid, menu and button events.
 * Page_Load warns when neither the site's nor the application's mail settings are usable, checks
 * licensing on first load and builds the grid. Each handler ends by calling GenerateGrid, which
 * rebuilds the rows from the user's reports, sorts them by the sort string kept in Session and
 * rebinds, so the sort order survives postbacks.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using RalveLia.Config.ConfigFiles;
using EvbeDex.Common.Utilities.Text;
using System.Linq.Dynamic.Core;
using EvbeDex.Web;
using SSWeb.HelperClasses;
using SSWeb.HelperClasses.BackgroundTasks;
using SSWeb.HelperClasses.Licensing;
using EvbeDex.HyperControls;

namespace SSWeb.Client
{
    public partial class frmEmailReports : CustomPage
    {
        public string SortString
        {
            get
            {
                // Falls back to "report asc" when the session holds nothing. The value goes
                // straight to Dynamic LINQ OrderBy, so it must name a property of the row type
                // built in GenerateGrid, optionally followed by asc or desc.
                return Session["ServerSortString"] as string ?? "report asc";
            }
            set { Session["ServerSortString"] = value; }
        }
        protected override void OnInit(EventArgs e)
        {
            HyperGrid1.SortChanged += HyperGrid1_SortChanged;
            HyperGrid1.RegenerateGrid += HyperGrid1_RegenerateGrid;
            Load += Page_Load;
            // Add opens the editor popup on the client with no edit parameter, so the editor
            // starts a new report. The grid's URL column instead passes ?edit={GUID}.
            btnAdd.ClientSideCommand = "Popup('" + WebPath.VirtualAppPath + "Client/frmEmailReport.aspx', 800, 600, '');";
            menuItems.Clicked += ActionsMenu_Clicked;
            btnDelete.Click += btnDelete_Click;

            lnkRefresh.Click += lnkRefresh_Click;
            base.OnInit(e);
        }

        private void Page_Load(object sender, EventArgs e)
        {
            Title = GlobalStrings.ScheduledEmailReports;

            var site = ConfigSiteSettings.GetOne(Authentication.ActiveAccount.SiteID);
            var config = AppConfigFile.Settings;

            // The warning appears only when both levels fail. A site with no SMTP server, an
            // invalid sender or the placeholder address falls back to the application defaults,
            // and only if those fail too is ResultFailure set. The page still renders.
            if (!site.SMTPServer.HasValue() || !Parser.VerifyEmailNoExceptions(site.EmailReportFromAddress) || site.EmailReportFromAddress.EqualsInvariant("someone@yourdomain.com"))
            {
                if (!config.DefaultSMTPServer.HasValue() || !Parser.VerifyEmailNoExceptions(config.FromEmailAddress) || config.FromEmailAddress.EqualsInvariant("someone@yourdomain.com"))
                {
                    ResultFailure = GlobalStrings.NoSMTPSettingsMessage;
                }
            }

            contextMenu.CreateContext(HyperGrid1, ActionsMenu_Clicked, new object[] {btnEdit, btnDelete, ActionsMenu});

            if (!IsPostBack)
            {
                //Make sure the license is valid for SSE before allowing this feature
                if (!LicensingHelper.HasEnterpriseFunctionality)
                {
                    //License is no longer valid, so take us back to the default view
                    Response.Redirect("~/Default.aspx");
                    return;
                }

                // On postbacks the grid is rebuilt only by the event handlers.
                GenerateGrid();
            }
        }

        void HyperGrid1_RegenerateGrid(object sender, EventArgs args)
        {
            GenerateGrid();
        }

        void HyperGrid1_SortChanged(object sender, HyperGrid.SortChangedEventArgs args)
        {
            SortString = args.SortString;
            GenerateGrid();
        }

        void ActionsMenu_Clicked(object sender, EvbeDex.Web.WebControls.MenuClickedEventArgs args)
        {
            var clicked = args.ClickedItem.Value;
            // Only the item whose value is "SendNow" is handled; any other clicked value does
            // nothing.
            if (clicked == "SendNow")
            {
                SendNow();
            }
        }

        void btnDelete_Click(object sender, EventArgs e)
        {
            var user = ConfigUser.GetOne(Authentication.ActiveAccount.SiteID, Authentication.ActiveAccount.Username, Authentication.IsImpersonating);
            // Checked row keys are report GUIDs because the checkbox column binds "id". With
            // nothing checked, the unchanged list is still saved.
            user.ScheduledReports.RemoveAll(item => HyperGrid1.CheckedRows.Contains(item.GUID));
            user.Save();
            GenerateGrid();
        }

        private void SendNow()
        {
            var site = ConfigSiteSettings.GetOne(Authentication.ActiveAccount.SiteID);
            var config = AppConfigFile.Settings;

            // This repeats Page_Load's mail-settings check. It only sets the failure message and
            // does not stop the reports being marked.
            if (!site.SMTPServer.HasValue() || !Parser.VerifyEmailNoExceptions(site.EmailReportFromAddress) || site.EmailReportFromAddress.EqualsInvariant("someone@yourdomain.com"))
            {
                if (!config.DefaultSMTPServer.HasValue() || !Parser.VerifyEmailNoExceptions(config.FromEmailAddress) || config.FromEmailAddress.EqualsInvariant("someone@yourdomain.com"))
                {
                    ResultFailure = GlobalStrings.NoSMTPSettingsMessage;
                }
            }

            //Now mark them for immediate sending...
            var changed = false;
            foreach (var id in HyperGrid1.CheckedRows)
            {
                var report = CurrentUser.ScheduledReports.FirstOrDefault(s => s.GUID == id);
                if (report != null)
                {
                    // Resetting the last-sent time to MinValue is how a report is marked for
                    // immediate sending here. GenerateGrid shows that value as an empty Last Sent
                    // cell.
                    report.DateLastSentUTC = DateTime.MinValue;
                    changed = true;
                }
            }

            // Saving and forcing a send happen only if at least one checked GUID matched a report.
            // Checked IDs that are no longer present are skipped silently.
            if (changed)
            {
                CurrentUser.Save();
                EmailReportThread.ForceSend();
                ResultSuccess = Strings.Client.frmEmailReports.SendNowSuccess;
            }
            GenerateGrid();
        }

        void lnkRefresh_Click(object sender, EventArgs e)
        {
            GenerateGrid();
        }

        private void GenerateGrid()
        {
            // MinValue becomes null so the date column is blank, and other times are converted to
            // the site time zone. AsQueryable lets OrderBy take the sort text. Sorting works on
            // display strings, so freq orders alphabetically by localized text, for example Daily,
            // Monthly, Weekly, not by period length.
            var model = GetScheduledReports()
                .Select(r => new
                {
                    id = r.GUID,
                    report = GetReportName(r),
                    freq = GetFrequencyText(r.Frequency),
                    emailto = r.ToAddress,
                    Language = LanguageText(r.LanguageOverride),
                    DateLastSentLocal = r.DateLastSentUTC == DateTime.MinValue ? (DateTime?)null : SiteHelper.TimeZone.ConvertFromUtc(r.DateLastSentUTC, true)
                })
                .AsQueryable()
                .OrderBy(SortString)
                .ToList();

            HyperGrid1.SortString = SortString;
            HyperGrid1.Columns = new List<HGDataColumn>
            {
                new HGUrlColumn("id", WebPath.VirtualAppPath + "Client/frmEmailReport.aspx?edit={0}"),
                new HGCheckBoxColumn("id"),
                new HGDataColumn("report", GlobalStrings.CustomReport) { AutoSort = "report" },
                new HGDataColumn("emailto", Strings.Client.frmEmailReports.Recipient) { AutoSort = "emailto" },
                new HGDataColumn("freq", GlobalStrings.Frequency) { AutoSort = "freq", HorizontalAlign = System.Web.UI.WebControls.HorizontalAlign.Center },
                new HGDataColumn("Language", GlobalStrings.Language) { AutoSort = "Language", HorizontalAlign = System.Web.UI.WebControls.HorizontalAlign.Center },
                new HGDateTimeColumn("DateLastSentLocal", GlobalStrings.LastSent, false) { AutoSort = "DateLastSentLocal", HorizontalAlign = System.Web.UI.WebControls.HorizontalAlign.Center }
            };

            // Double-click reuses the URL column, so that column must stay first in the list
            // above.
            HyperGrid1.DoubleClickUrlColumn = HyperGrid1.Columns[0] as HGUrlColumn;
            HyperGrid1.DoubleClickCallback = "Popup";
            HyperGrid1.DataSource = model;
            HyperGrid1.DataBind();

            (Master as EvbeDex.MasterPages.V5.Inner).SetSecondaryTitle(string.Format(GlobalStrings.GridCounter, model.Count));
        }

        /// <summary> Gets all scheduled reports that are valid for the current user </summary>
        private List<ConfigScheduledReport> GetScheduledReports()
        {
            // Reports whose ReportID no longer resolves are hidden from the grid but stay in the
            // user's saved list.
            var reports = new List<ConfigScheduledReport>();
            foreach (var sched in CurrentUser.ScheduledReports)
            {
                if (GetCustomReport(sched.ReportID) != null)
                {
                    reports.Add(sched);
                }
            }

            return reports;
        }

        private string GetReportName(ConfigScheduledReport report)
        {
            var rep = GetCustomReport(report.ReportID);
            if (rep != null)
            {
                var name = rep.name;
                // A name starting with "@" is treated as a global resource key and replaced by its
                // looked-up text.
                if (name.StartsWith("@"))
                {
                    name = EvbeDex.Common.ResourceManager.GetGlobalResourceStringNoReplaceIfNotPresent(name);
                }

                return name;
            }
            // This fallback is not reached from the grid, because GetScheduledReports already
            // drops reports that do not resolve.
            return report.ReportID;
        }

        private string GetFrequencyText(int frequency)
        {
            // Frequency is a day count: 7 shows Weekly, 30 shows Monthly, and any other value
            // shows Daily.
            switch (frequency)
            {
                case 7:
                    return GlobalStrings.Weekly;
                case 30:
                    return GlobalStrings.Monthly;
                default:
                    return GlobalStrings.Daily;
            }
        }

        public string LanguageText(string shortName)
        {
            try
            {
                // The CultureInfo constructor throws for a null or unrecognized name. The empty
                // catch then lets the raw name be returned unchanged.
                return new CultureInfo(shortName).DisplayName;
            }
            catch
            {
            }
            return shortName;
        }
    }
}
