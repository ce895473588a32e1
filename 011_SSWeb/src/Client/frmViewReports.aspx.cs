/*
 * Shows one report in the page and sets up its export, print, e-mail and favourite tasks.
 * Page_Load reads the report type from the query string and fills a fresh ReportRequestInfo
 * through LoadCustomReport or LoadReportItem. SetTasks then builds the task links. The page runs
 * one query per entry of MultiReportSettings on the site's server and renders all the results into
 * one HTML literal. The request is stored in the session only after a successful render, and the
 * e-mail popup and the favourite button read it from there. Page_Load runs on every request,
 * including the Add to favourites postback, so the stored request and _reportTitle describe the
 * report just rebuilt before that click handler runs.
 */
using System;
using System.Text;
using System.Web;
using Literal = System.Web.UI.WebControls.Literal;
using EvbeDex.Common;
using EvbeDex.Common.Utilities;
using EvbeDex.Web.HttpHandlers;
using EvbeDex.Web.WebControls;
using RalveLia.Config.Remoting.POCO;
using RalveLia.Config.V3;
using SSWeb.HelperClasses;
using SSWeb.HelperClasses.Reports;
using SSWeb.HelperClasses.Utility;
using SSWeb.UserControls;

namespace SSWeb.Client
{
    /// <summary>
    /// The report viewer that the report links open: a report item (ReportType=ReportItem or Standard,
    /// subReportName=its ID), a data-mining report (Interactive, subReportName=INT_..., file=the page or
    /// IP), a favourite (Favorite, ReportID=its guid) or a custom report (Custom, ReportID=its guid).
    /// The settings bar chooses dates, rows, sort, chart and filters; the request is kept in the
    /// session for the task popups.
    /// </summary>
    public class frmViewReports : CustomPage
    {
        protected MenuBar menuTasks;
        protected MenuItem btnGenerate;
        protected MenuItem mnuTasks;
        protected MenuItem btnAddToFavorites;
        protected MenuItem mnuExport;
        protected MenuItem mnuExportCsv;
        protected MenuItem mnuExportPdf;
        protected MenuItem mnuExportJson;
        protected MenuItem mnuPrint;
        protected MenuItem mnuEmail;
        protected ReportSettingsBar ReportSettingsBar1;
        protected Literal txtRenderedReport;

        /// <summary>
        /// The name of the report shown
        /// </summary>
        private string _reportTitle = "";

        /// <summary>
        /// The report last shown, read by the e-mail popup
        /// </summary>
        public ReportRequestInfo ReportRequestData
        {
            // Never returns null: when the session slot is empty, a new ReportRequestInfo is
            // created, stored in it and returned.
            get { return (ReportRequestInfo)(Session["ClientReportRequestInfo"] ?? (Session["ClientReportRequestInfo"] = new ReportRequestInfo())); }
            set { Session["ClientReportRequestInfo"] = value; }
        }

        private ReportTypes RequestedType
        {
            get
            {
                // Matching ignores case. Standard, ReportItem, an unknown value and a missing
                // parameter all fall to the default.
                switch ((Request.QueryString["ReportType"] ?? "").ToLowerInvariant())
                {
                    case "custom":
                        return ReportTypes.Custom;
                    case "favorite":
                        return ReportTypes.Favorite;
                    case "interactive":
                        return ReportTypes.Interactive;
                    default:
                        return ReportTypes.ReportItem;
                }
            }
        }

        protected override void OnInit(EventArgs e)
        {
            CommonCssHandler.RegisterCommonCssFile(this, "Reporting/");
            JavascriptHandler.RegisterCommonJSFile(this, "Reports/");
            Load += Page_Load;
            btnAddToFavorites.Click += btnAddToFavorites_Click;
            base.OnInit(e);
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            btnGenerate.Text = GlobalStrings.GenerateReport;
            mnuTasks.Text = Strings.Client.frmViewReports.Tasks;
            btnAddToFavorites.Text = Strings.Client.frmViewReports.AddToFavorites;
            mnuExport.Text = Strings.Client.frmViewReports.ExportReport;
            mnuExportCsv.Text = GlobalStrings.FileType_CSV;
            mnuExportPdf.Text = GlobalStrings.FileType_PDF;
            mnuPrint.Text = Strings.Client.frmViewReports.PrintReport;
            mnuEmail.Text = GlobalStrings.Email;

            // A new RequestGuid is made on every load, so each rendering, postbacks included, gets
            // its own ID.
            var info = new ReportRequestInfo { ReportType = RequestedType, TimeZoneIndex = SiteSettings.TimeZoneIndex, RequestGuid = Guid.NewGuid().ToString("N") };
            // A custom report takes its settings from the saved report, and every other type goes
            // through the report item and the settings bar. Either loader sets ResultFailure
            // before it returns false.
            if (!(info.ReportType == ReportTypes.Custom ? LoadCustomReport(info) : LoadReportItem(info)))
            {
                // A date error keeps the settings bar, its dates and Generate, so they can be put right.
                menuTasks.Visible = ReportSettingsBar1.Visible = ReportSettingsBar1.TheReportItem != null;
                mnuTasks.Visible = false;
                return;
            }
            // Task links are set before the queries run, so they remain in place when rendering
            // then fails in the catch below.
            SetTasks(info);
            try
            {
                var renderer = new ReportRenderer(CurrentUser, CurrentSite) { DeliveryFormat = ReportDeliveryFormat.Web };
                // There is one result per settings entry: a custom report with three items runs
                // three queries, and any other report runs one.
                var results = new QueryDataReturn[info.MultiReportSettings.Length];
                for (int i = 0; i < results.Length; i++)
                {
                    var generator = new ReportQueryGenerator(new ReportRenderItem(renderer, info.MultiReportSettings[i], CurrentSite, CurrentUser), CurrentSite.ID, CurrentUser.UserName);
                    generator.GenerateQuery();
                    results[i] = ServiceCommunication.ExecuteQuery(CurrentSite.GetServer().IP, generator.QueryText, generator.OtherValues);
                }
                var report = new StringBuilder();
                // All results are written together, in the order of MultiReportSettings.
                renderer.WriteReportResults(report, results, info);
                txtRenderedReport.Text = report.ToString();
                // This line is skipped when a query throws, so the session keeps the previously
                // shown report for the popups.
                ReportRequestData = info;
            }
            catch (Exception ex)
            {
                Log.Trace(ex);
                // The full exception goes to the trace log. The user sees a connection message
                // when the exception text contains "refused" and a general generation error
                // otherwise.
                ResultFailure = ex.Message.IndexOfInvariant("refused") > -1 ? GlobalStrings.ErrorCannotConnect : Strings.Client.frmViewReports.ErrorGeneratingReport;
            }
        }

        /// <summary>
        /// A custom report: each of its items with its own date range, so the settings bar is not shown
        /// </summary>
        private bool LoadCustomReport(ReportRequestInfo info)
        {
            // A missing ReportID is passed on as an empty string rather than null.
            CustomReport customReport = GetCustomReport(Request.QueryString["ReportID"] ?? "");
            if (customReport == null)
            {
                ResultFailure = GlobalStrings.NoReport;
                return false;
            }
            Title = _reportTitle = customReport.name;
            ReportSettingsBar1.Visible = false;
            // Only the custom report's guid is set here; SetTasks puts it into the export links as
            // the report ID.
            info.TheReportSettings = new ReportSettings { ReportItemId = customReport.guid };
            // GetReportSettings yields the entries whose count decides how many queries Page_Load
            // runs.
            info.MultiReportSettings = ReportSettings.GetReportSettings(customReport, new ReportSettings(), CurrentUser, CurrentSite);
            return true;
        }

        /// <summary>
        /// One report item, a data-mining report or a favourite, with the settings bar's choices
        /// </summary>
        private bool LoadReportItem(ReportRequestInfo info)
        {
            FavoriteReportRequest favorite = null;
            string reportId = Request.QueryString["subReportName"] ?? "";
            string file = Request.QueryString["file"] ?? "";
            if (info.ReportType == ReportTypes.Favorite)
            {
                // When the favourite is not found, reportId and file keep their query-string
                // values, and the item lookup below decides whether anything can be shown.
                favorite = GetFavoriteReport(Request.QueryString["ReportID"] ?? "");
                if (favorite != null)
                {
                    reportId = favorite.reportId;
                    file = favorite.interactiveFilePath ?? "";
                }
            }
            ReportItem reportItem = Global.ReportConfig.GetReportItem(reportId);
            if (reportItem == null)
            {
                ResultFailure = GlobalStrings.NoReport;
                return false;
            }

            var bar = ReportSettingsBar1;
            bar.TheReportItem = reportItem;
            // The bar's menus are built on every request, postbacks included, while the defaults
            // below are applied only on the first request.
            bar.InitMenusFromReport(SiteSettings, CurrentUser, false);
            // On a postback the bar holds what the user chose, and loading the defaults or the
            // favourite's stored choices here would overwrite it.
            if (!IsPostBack)
            {
                bar.LoadMenuDefaults(CurrentUser);
                DateTime start, stop;
                // A favourite's own date range type takes precedence over the user's default, and
                // the range is worked out in the site's time zone.
                ReportRequest.GetDateRange(favorite == null ? CurrentUser.DefaultDateRange : favorite.dateRangeType, SiteSettings.TimeZoneIndex, out start, out stop, false);
                bar.SetDateRangeToDatePicker(start, stop);
                if (favorite != null)
                {
                    // Sort and chart are copied only when the favourite holds a value, so
                    // otherwise the defaults just loaded stay. Rows, filter set and spider filter
                    // are copied as stored.
                    bar.SelectedTableRows = favorite.rowCount;
                    if (favorite.sortBy.HasValue())
                        bar.SelectedSort = favorite.sortBy;
                    if (favorite.chartType.HasValue())
                        bar.SelectedChartType = favorite.chartType;
                    bar.SelectedFilterSet = favorite.filterSetGuid;
                    bar.SelectedSpider = favorite.spiderFilter;
                }
            }

            string errorText;
            // The picker is read on every request. An invalid entry stops the load with the
            // picker's own message, and Page_Load then leaves the bar visible so it can be
            // corrected.
            if (!bar.TryGetDateRangeFromDatePicker(out DateTime first, out DateTime last, out errorText))
            {
                ResultFailure = errorText;
                return false;
            }
            // After this the picker shows the range that the report actually uses.
            bar.SetDateRangeToDatePicker(first, last);
            var settings = new ReportSettings { ReportItemId = reportItem.ReportID, ReportIDForHelp = reportItem.ReportID };
            bar.FillReportSettings(SiteSettings, settings, false);
            // && binds before ||, so the report is interactive when the page was asked for a
            // data-mining report, or when the favourite shown was saved as "interactive".
            if (info.ReportType == ReportTypes.Interactive || favorite != null && favorite.reportType.EqualsInvariant("interactive"))
            {
                settings.IsInteractive = true;
                settings.InteractiveFileName = file;
            }
            info.TheReportSettings = settings;
            // A single entry, so Page_Load runs one query.
            info.MultiReportSettings = new[] { settings };

            string title = ResourceManager.GetGlobalResourceString(reportItem.TitleResourceName);
            // A favourite shows its saved name. Otherwise a data-mining report gets the DataMining
            // text, a colon and the item's title, and any other report gets the title alone.
            Title = _reportTitle = favorite != null ? favorite.friendlyName : settings.IsInteractive ? GlobalStrings.DataMining + ": " + title : title;
            return true;
        }

        /// <summary>
        /// The export links and the print and e-mail popups of the report shown
        /// </summary>
        private void SetTasks(ReportRequestInfo info)
        {
            ReportSettings settings = info.TheReportSettings;
            // A custom report is identified by its guid alone, since each of its items carries its
            // own dates. Other reports carry their settings in the link: for 50 rows the query
            // holds rows=50, both dates in yyyy-MM-dd form, and the URL-encoded sort, file and
            // spider filter.
            string query = info.ReportType == ReportTypes.Custom
                ? string.Format("{0}?reportType=custom&siteID={1}", HttpUtility.UrlEncode(settings.ReportItemId), CurrentSite.ID)
                : string.Format("{0}?siteID={1}&dateBegin={2:yyyy-MM-dd}&dateEnd={3:yyyy-MM-dd}&rows={4}&orderBy={5}&file={6}&SpiderFilter={7}", HttpUtility.UrlEncode(settings.ReportItemId), CurrentSite.ID,
                    settings.StartDate, settings.StopDate, settings.MaxRows, HttpUtility.UrlEncode(settings.OrderBy), HttpUtility.UrlEncode(settings.InteractiveFileName), HttpUtility.UrlEncode(settings.SpiderFilter));
            // The same query serves all three export formats, with only outputFormat differing;
            // ReportDataHandler picks CSV, PDF or JSON from it.
            string export = VPath + "Common/HttpHandlers/ReportData.ashx/" + query + "&outputFormat=";
            mnuExportCsv.NavigateUrl = export + "csv";
            mnuExportPdf.NavigateUrl = export + "pdf";
            mnuExportJson.NavigateUrl = export + "json";
            // The whole query is encoded into one parameter for the print preview, and the
            // resulting URL is passed through XSSHelper before it goes inside the quoted script
            // string.
            mnuPrint.ClientSideCommand = string.Format("window.open('{0}', 'PrintPreview', 'width=800,height=600,resizable=yes,scrollbars=yes')",
                XSSHelper.SanitizeForScript(VPath + "Client/Popups/frmPrintPreview.aspx?query=" + HttpUtility.UrlEncode(query)));
            // The e-mail popup gets no report in its URL; it reads ReportRequestData from the
            // session.
            mnuEmail.ClientSideCommand = string.Format("SpawnHyperWindow('{0}', 600, 500, null)", XSSHelper.SanitizeForScript(VPath + "Client/Popups/frmEmailReport.aspx"));
            mnuTasks.Visible = true;
            // Custom reports and favourites don't offer the button; only single items and
            // data-mining reports do.
            btnAddToFavorites.Visible = info.ReportType != ReportTypes.Custom && info.ReportType != ReportTypes.Favorite;
        }

        /// <summary>
        /// Saves the report shown, with the user's default date range, as a favourite, which the report
        /// tree then lists
        /// </summary>
        private void btnAddToFavorites_Click(object sender, EventArgs e)
        {
            // Reads the request that Page_Load stored earlier in this same postback, so it
            // reflects the bar's current choices; _reportTitle was set in that same pass.
            ReportSettings settings = ReportRequestData.TheReportSettings;
            CurrentUser.FavoriteReports.Add(new FavoriteReportRequest
            {
                reportType = settings.IsInteractive ? "interactive" : "reportitem",
                reportId = settings.ReportItemId,
                friendlyName = _reportTitle,
                dateRangeType = CurrentUser.DefaultDateRange,
                rowCount = settings.MaxRows,
                sortBy = settings.OrderBy,
                chartType = settings.ChartType,
                interactiveFilePath = settings.InteractiveFileName,
                spiderFilter = settings.SpiderFilter
            });
            // The favourite lives in the user's list, so saving the user is what stores it.
            CurrentUser.Save();
            ResultSuccess = GlobalStrings.SettingsSaved;
            System.Web.UI.ScriptManager.RegisterStartupScript(this, GetType(), "refreshTree", "if(parent.UpdateSection) parent.UpdateSection('reload');", true);
        }
    }
}
