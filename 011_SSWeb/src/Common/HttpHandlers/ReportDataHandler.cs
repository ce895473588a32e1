/*
 * Builds report data and delivers it over HTTP or to the e-mail code. ProcessRequestAsync parses
 * the request into ReportInputs, turns away users who may not see the site, builds the result with
 * GenerateReport and hands it to a CSV, PDF or JSON generator. The three GenerateEmailReport
 * methods pass the same kind of result to EmailReportGenerator. GenerateReport turns the inputs
 * into one ReportSettings per report item and queries each item on the site's server, and
 * ToReportItem turns each item's result table into columns and rows of display values. All the
 * work runs synchronously, and the returned tasks are already complete.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.Linq;
using System.Threading.Tasks;
using System.Web;
using RalveLia.Config;
using RalveLia.Config.V3;
using EvbeDex.Common;
using SSWeb.Common.HttpHandlers.JsonObjects;
using SSWeb.Common.HttpHandlers.ReportGenerators;
using SSWeb.HelperClasses;
using SSWeb.HelperClasses.Files;
using SSWeb.HelperClasses.Reports;
using SSWeb.HelperClasses.TableRendering;

namespace SSWeb.Common.HttpHandlers
{
    /// <summary>
    /// Answers report data requests (Common/HttpHandlers/ReportData.ashx/{reportId}?siteID=..&amp;outputFormat=json|csv|pdf) and builds the
    /// report data for e-mailed reports: each report item is queried on the site's server and its rows are
    /// formatted by the report's column renderers.
    /// </summary>
    public class ReportDataHandler : HttpAsyncHandler, System.Web.SessionState.IRequiresSessionState
    {
        /// <summary>
        /// The class keeps no fields; each request's state lives in local variables.
        /// </summary>
        public override bool IsReusable
        {
            get { return true; }
        }

        protected override Task ProcessRequestAsync(HttpContext context)
        {
            // Only a signed-in user of the site (or the system administrator) gets its reports.
            var inputs = ReportInputs.FromQueryString(context.Request);
            var user = Authentication.CurrentUser;
            // Answers 403 when nobody is signed in, or when a signed-in user who is not the system
            // administrator asks for another site's ID. A user of site 4 asking for siteID=4
            // passes.
            if (user == null || (!Authentication.SystemAdminLoggedIn && user.SiteID != inputs.siteID))
            {
                context.Response.StatusCode = 403;
                // Only the status is set before the completed task is returned; no report is
                // built.
                return Task.FromResult(0);
            }
            // Built on the request's thread: the renderers read the request's context.
            var result = GenerateReport(inputs, user);
            ReportGeneratorBase generator;
            // Any format other than csv or pdf, including a missing one, gets JSON.
            switch (inputs.OutputFormat)
            {
                case "csv":
                    generator = new CsvReportGenerator();
                    break;
                case "pdf":
                    generator = new PdfReportGenerator();
                    break;
                default:
                    generator = new JsonReportGenerator();
                    break;
            }
            generator.RenderReport(context, result);
            return Task.FromResult(0);
        }

        /// <summary>
        /// The three e-mail entry points build the same result and differ only in the
        /// EmailReportGenerator preparation they call. user may be null here, and GenerateReport
        /// handles that case.
        /// </summary>
        public static EmailReportGenerator.GeneratedEmailReport GenerateEmailReport(ReportInputs inputs, ConfigUser user)
        {
            return EmailReportGenerator.PrepareReportData(GenerateReport(inputs, user));
        }

        public static EmailReportGenerator.GeneratedEmailReport GenerateEmailReportWithPdf(ReportInputs inputs, ConfigUser user)
        {
            return EmailReportGenerator.PrepareReportDataWithPdf(GenerateReport(inputs, user));
        }

        public static EmailReportGenerator.GeneratedEmailReport GenerateEmailReportWithCsv(ReportInputs inputs, ConfigUser user)
        {
            return EmailReportGenerator.PrepareReportDataWithCsv(GenerateReport(inputs, user));
        }

        /// <summary>
        /// Queries every item of the requested report (one report item, or each item of a custom report)
        /// </summary>
        public static ReportHandlerResult GenerateReport(ReportInputs inputs, ConfigUser user)
        {
            // Started before any lookup, so GenerationMilliseconds covers the queries and the row
            // formatting.
            var watch = Stopwatch.StartNew();
            var site = ConfigSite.GetOne(inputs.siteID);
            var result = new ReportHandlerResult { RequestID = inputs.requestID, InputParameters = inputs };
            var settingsList = new List<ReportSettings>();
            if (inputs.ReportType == ReportInputs.ReportTypes.CustomReport)
            {
                // A custom report is looked up only among the user's own reports. With no user, or
                // no report matching the guid, the request ends with 404.
                var customReport = user == null ? null : user.CustomReports.FirstOrDefault(c => c.guid == inputs.ReportId);
                if (customReport == null)
                    throw new HttpException(404, "Custom report not found");
                result.Title = customReport.name;
                settingsList.AddRange(ReportSettings.GetReportSettings(customReport, new ReportSettings(), user, site));
            }
            else
            {
                // Null text inputs become empty strings, and the loop below fills an empty OrderBy
                // from the item's default sort.
                settingsList.Add(new ReportSettings { ReportItemId = inputs.ReportId, StartDate = inputs.DateStart, StopDate = inputs.DateEnd, OrderBy = inputs.orderBy ?? "", GroupBy = inputs.groupBy ?? "", MaxRows = inputs.rows, SpiderFilter = inputs.spiderFilter ?? "", InteractiveFileName = inputs.file ?? "" });
            }

            // The cells' display values are plain text (CSV, PDF, JSON and the mail's table encode them)
            var renderer = new ReportRenderer(user, site) { DeliveryFormat = ReportDeliveryFormat.EmailPlainText };
            // Items are processed in order. An unknown item ID aborts the whole report with 404,
            // even after earlier items have been queried.
            foreach (var settings in settingsList)
            {
                var ri = ConfigFileLoader.ReportConfig.GetReportItem(settings.ReportItemId);
                if (ri == null)
                    throw new HttpException(404, "Report item not found: " + settings.ReportItemId);
                // This also applies to custom report items whose settings carry no sort.
                if (settings.OrderBy == "")
                    settings.OrderBy = ri.DefaultSort;
                var rri = new ReportRenderItem(renderer, settings, site, user) { TheReportItem = ri };
                // Without a user, the query is generated with an empty user name.
                var generator = new ReportQueryGenerator(rri, site.ID, user == null ? "" : user.UserName);
                generator.GenerateQuery();
                rri.LoadReportResults(ServiceCommunication.ExecuteQuery(site.GetServer().IP, generator.QueryText, generator.OtherValues));
                result.ReportItems.Add(ToReportItem(renderer, rri, ri, site, user, inputs));
            }
            // A custom report keeps its own name; otherwise the first item's name becomes the
            // title. With no items, the title stays null.
            if (result.Title == null && result.ReportItems.Count > 0)
                result.Title = result.ReportItems[0].Properties.reportName;
            result.GenerationMilliseconds = watch.ElapsedMilliseconds;
            return result;
        }

        private static ReportHandlerResult.ReportItem ToReportItem(ReportRendererBase renderer, ReportRenderItemBase rri, ReportItem ri, ConfigSite site, ConfigUser user, ReportInputs inputs)
        {
            // Rank columns are dropped here, and the rank flag travels as Table.ShowRank instead.
            var columns = ColumnRenderer.Build(renderer, ri, new ColumnRendererBuildArgs { rri = rri, site = site, user = user }).Where(c => !(c is ColumnRank)).ToArray();
            // The report name is the settings' NameOverride when one is set, and the item's title
            // resource otherwise. Both dates are written as yyyy-MM-dd, and the chart type is
            // "none" when the input gives none.
            var item = new ReportHandlerResult.ReportItem
            {
                Properties = new ReportOutputProperties
                {
                    requestID = inputs.requestID,
                    reportId = ri.ReportID,
                    reportName = rri.TheReportSettings.NameOverride.HasValue() ? rri.TheReportSettings.NameOverride : ResourceManager.GetGlobalResourceString(ri.TitleResourceName),
                    dateBegin = rri.TheReportSettings.StartDate.ToString("yyyy-MM-dd"),
                    dateEnd = rri.TheReportSettings.StopDate.ToString("yyyy-MM-dd"),
                    siteID = site.ID,
                    siteName = site.Name,
                    orderBy = rri.TheReportSettings.OrderBy,
                    groupBy = rri.TheReportSettings.GroupBy,
                    rows = rri.TheReportSettings.MaxRows,
                    subtitleParams = new List<string>()
                },
                Chart = new ReportChartProperties { ChartType = string.IsNullOrEmpty(inputs.chartType) ? "none" : inputs.chartType, MaxDataPoints = 10 },
                Table = new ReportTableProperties { ShowRank = ri.ShowRank, Visible = true },
                Columns = new List<ReportDataColumnProperties>(),
                Rows = new List<ReportDataRow>(),
                Footers = new List<ReportDataRow>()
            };
            // A missing result table counts as empty, which gives an item with no columns and no
            // rows.
            var data = rri.ResultData ?? new DataTable();
            // Only renderer columns that the result table actually has are used. The same array
            // orders both the column list and every row's data points, so the Nth point of a row
            // belongs to the Nth column.
            var present = columns.Where(c => data.Columns.Contains(c.ColumnName)).ToArray();
            foreach (var col in present)
            {
                // The label drops <br> breaks so it fits on one line. Dates map to the date type;
                // counters, percentages, time spans and SEO ranks map to number; anything else
                // maps to text. RowCount repeats the table's row count on each column.
                item.Columns.Add(new ReportDataColumnProperties
                {
                    id = col.ColumnName,
                    label = ResourceManager.GetGlobalResourceStringNoReplaceIfNotPresent(col.HeaderResourceID).Replace("<br>", " "),
                    type = col is ColumnDate ? ReportDataColumnProperties.ColumnTypes.date : col is ColumnCounter || col is ColumnPercentage || col is ColumnTimeSpan || col is ColumnSeoRank ? ReportDataColumnProperties.ColumnTypes.number : ReportDataColumnProperties.ColumnTypes.text,
                    align = col.Align.ToString().ToLowerInvariant(),
                    visible = true,
                    showInTable = true,
                    RowCount = data.Rows.Count
                });
            }
            foreach (DataRow row in data.Rows)
            {
                var dataRow = new ReportDataRow();
                foreach (var col in present)
                    dataRow.DataPoints.Add(new ReportDataPoint { RawValue = Convert.ToString(row[col.ColumnName]), FormattedValue = col.GetCellValue(row, false) });
                item.Rows.Add(dataRow);
            }
            return item;
        }
    }
}
