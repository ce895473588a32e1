/*
 * Turns query results into HTML or plain-text report sections appended to a StringBuilder.
 * ReportRenderer.WriteReportResults pairs each result set with its ReportSettings according to the
 * request's report type and wraps each pair in a ReportRenderItem. GenerateReportItem then asks
 * that item to build its table and chart, and adds a header, an optional chart block and the table
 * in the form DeliveryFormat calls for. ReportRendererBase keeps the state shared by all sections
 * of one run: DeliveryFormat, ShowCharts and the local-path-to-content-id map filled while HTML
 * email charts are written. Set DeliveryFormat, ShowCharts and SaveToEmailReportLog before calling
 * WriteReportResults, since each section reads them while it renders.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Web.UI.WebControls;
using RalveLia.Config.Remoting.POCO;
using RalveLia.Config.Utility;
using RalveLia.Config.Utility.Logging;
using RalveLia.Config.V3;
using RalveLia.Config.ConfigFiles;
using EvbeDex.Common;
using EvbeDex.Common.Utilities;
using System.Linq;
using System.Web;
using EvbeDex.Common.Logging;
using SSWeb.HelperClasses.Files;

namespace SSWeb.HelperClasses.Reports
{
    /// <summary>
    /// Classify to render the reports
    /// </summary>
    public class ReportRenderer : ReportRendererBase
    {
        /// <summary>
        /// Site and user are handed to every ReportRenderItem this renderer creates.
        /// </summary>
        private readonly ConfigSite _site;
        private readonly ConfigUser _user;
        /// <summary>
        /// Flag to indicate whether or not the report is part of an optional email report log
        /// </summary>
        public bool SaveToEmailReportLog;

        /// <summary>
        /// Initializes this instance.
        /// </summary>
        public ReportRenderer(ConfigUser user, ConfigSite site)
        {
            _user = user;
            _site = site;
        }

        /// <summary>
        /// Writes a fully rendered report 
        /// </summary>
        /// <param name="sbReport">The sb report.</param>
        /// <param name="results">The results.</param>
        /// <param name="reportRequestData">The report settings.</param>
        public override void WriteReportResults(StringBuilder sbReport, QueryDataReturn[] results, ReportRequestInfo reportRequestData)
        {
            // Without a request guid nothing is rendered; only the NoReport text is appended.
            if (!reportRequestData.RequestGuid.HasValue())
            {
                sbReport.Append(GlobalStrings.NoReport);
                return;
            }
            switch (reportRequestData.ReportType)
            {
                // Favorite reports take the interactive path when their settings say so, and that
                // path uses only results[0].
                case ReportTypes.Favorite:
                    if (reportRequestData.TheReportSettings.IsInteractive)
                    {
                        WriteInteractiveReportResults(sbReport, reportRequestData.TheReportSettings, results[0]);
                    }
                    else
                    {
                        WriteReportItemReportResults(sbReport, results, reportRequestData);
                    }
                    break;
                case ReportTypes.ReportItem:
                    WriteReportItemReportResults(sbReport, results, reportRequestData);
                    break;
                case ReportTypes.Interactive:
                    WriteInteractiveReportResults(sbReport, reportRequestData.TheReportSettings, results[0]);
                    break;
                case ReportTypes.Custom:
                    // Custom reports pair MultiReportSettings[i] with results[i]; rendering stops
                    // at the shorter of the two arrays, so extra results or extra settings are
                    // ignored.
                    for (var i = 0; i < reportRequestData.MultiReportSettings.Length; i++)
                    {
                        if (i >= results.Length) break;
                        if (reportRequestData.MultiReportSettings[i].IsInteractive)
                        {
                            WriteInteractiveReportResults(sbReport, reportRequestData.MultiReportSettings[i], results[i]);
                        }
                        else
                        {
                            // The argument types select the private per-section overload
                            // WriteReportResults(StringBuilder, ReportSettings, QueryDataReturn),
                            // not this method.
                            WriteReportResults(sbReport, reportRequestData.MultiReportSettings[i], results[i]);
                        }
                    }
                    break;
            }
        }

        /// <summary>
        /// Writes a report item report
        /// </summary>
        /// <param name="sbReport">The sb report.</param>
        /// <param name="results"></param>
        /// <param name="reportRequestData"></param>
        private void WriteReportItemReportResults(StringBuilder sbReport, QueryDataReturn[] results, ReportRequestInfo reportRequestData)
        {
            // SEO report items render one section per entry in MultiReportSettings, matched by
            // index to results and stopping at the shorter array; TheReportSettings only decides
            // which branch runs.
            if (reportRequestData.TheReportSettings.IsSeo)
            {
                for (var i = 0; i < reportRequestData.MultiReportSettings.Length; i++)
                {
                    if (i >= results.Length) break;
                    WriteReportResults(sbReport, reportRequestData.MultiReportSettings[i], results[i]);
                }
            }
            else
            {
                // Non-SEO items render a single section from the first result set.
                WriteReportResults(sbReport, reportRequestData.TheReportSettings, results[0]);
            }
        }

        /// <summary>
        /// Writes the report results.
        /// </summary>
        /// <param name="sbReport">The sb report.</param>
        /// <param name="reportSettings">The report settings.</param>
        /// <param name="results">The results.</param>
        private void WriteReportResults(StringBuilder sbReport, ReportSettings reportSettings, QueryDataReturn results)
        {
            // The constructor loads the report item from the settings' ReportItemId;
            // LoadReportResults then attaches the data before GenerateReportItem renders it.
            ReportRenderItem rri = new ReportRenderItem(this, reportSettings, _site, _user);
            rri.LoadReportResults(results);
            sbReport.Append(GenerateReportItem(rri));
        }

        /// <summary>
        /// Writes the interactive report results.
        /// </summary>
        /// <param name="sbReport">The sb report.</param>
        /// <param name="reportSettings">The report settings.</param>
        /// <param name="results">The results.</param>
        private void WriteInteractiveReportResults(StringBuilder sbReport, ReportSettings reportSettings, QueryDataReturn results)
        {
            // Interactive sections take their report item from ReportIDForHelp and assign it after
            // loading results, replacing any item the constructor found by ReportItemId, so the
            // title and chart engine come from this item.
            ReportItem interactiveReport = ConfigFileLoader.ReportConfig.GetReportItem(reportSettings.ReportIDForHelp);
            ReportRenderItem rri = new ReportRenderItem(this, reportSettings, _site, _user);
            rri.LoadReportResults(results);
            rri.TheReportItem = interactiveReport;
            sbReport.Append(GenerateReportItem(rri));
        }

        /// <summary>
        /// Generates a report
        /// </summary>
        /// <param name="rri"></param>
        /// <returns></returns>
        private string GenerateReportItem(ReportRenderItem rri)
        {
            // Section text is built here and copied to the result only when rendering finished
            // without an exception.
            var sbTempItem = new StringBuilder();
            var toReturn = new StringBuilder();
            try
            {
                // The renderer's logging flag is copied onto the item before rendering so the item
                // can log as well.
                rri.SaveToEmailReportLog = SaveToEmailReportLog;
                if (rri.SaveToEmailReportLog) Log.EmailReports.Add("      -- Done querying, rendering objects", LogLevels.ExtremeDebug);
                // RenderObjects must run before the checks below, since it sets IsResultSetEmpty,
                // ChartUrl and TableHtml.
                rri.RenderObjects();
                if (rri.SaveToEmailReportLog) Log.EmailReports.Add("      -- Done rendering objects, drawing", LogLevels.ExtremeDebug);
                // NameOverride takes precedence; an empty one falls back to the report item's
                // resource title.
                var reportHeaderName = rri.TheReportSettings.NameOverride;
                if (!reportHeaderName.HasValue()) reportHeaderName = ResourceManager.GetGlobalResourceString(rri.TheReportItem.TitleResourceName);
                // Both header forms are built for every section, each computing the summary list
                // again, though only one of them is used for a given format.
                string headerHtml = GetReportItemHeaderHtml(GetReportSummaryList(rri), reportHeaderName, rri.TheReportSettings.GroupBy);
                string headerPlainText = GetReportItemHeaderPlainText(GetReportSummaryList(rri), reportHeaderName, rri.TheReportSettings.GroupBy);
                // An empty result set still gets a header and a no-data message: HTML for
                // EmailHtml and Web, plain text for every other format.
                if (rri.IsResultSetEmpty)
                {
                    if (rri.Renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || rri.Renderer.DeliveryFormat == ReportDeliveryFormat.Web)
                    {
                        sbTempItem.Append(headerHtml);
                        sbTempItem.AppendFormat("<div class=\"report\" id=\"{0}\"> ", rri.TheReportSettings.ReportItemId);
                        sbTempItem.Append($"<div class='NoItems'>{GlobalStrings.ReportItem_NoData}</div></div>");
                    }
                    else
                    {
                        sbTempItem.Append(headerPlainText);
                        sbTempItem.Append((GlobalStrings.ReportItem_NoData + " \r\n"));
                    }
                }
                else
                {
                    // For non-empty results the HTML forms open a report div keyed by
                    // ReportItemId, which the table branch below closes; EmailPlainText gets only
                    // the title line, and a format that is neither gets no header here.
                    if (rri.Renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || rri.Renderer.DeliveryFormat == ReportDeliveryFormat.Web)
                    {
                        sbTempItem.Append(headerHtml);
                        sbTempItem.AppendFormat("<div class=\"report\" id=\"{0}\"> ", rri.TheReportSettings.ReportItemId);
                    }
                    else if (rri.Renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText)
                    {
                        sbTempItem.AppendFormat("{0} \r\n", reportHeaderName);
                    }
                    // A chart block is written only when RenderObjects produced a ChartUrl, the
                    // format is HTML and ShowCharts is set.
                    if (rri.ChartUrl != "")
                    {
                        if (rri.Renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || rri.Renderer.DeliveryFormat == ReportDeliveryFormat.Web)
                        {
                            if (ShowCharts)
                            {
                                // In HTML email the chart's path under the chart images folder is
                                // replaced by a cid: reference from AddMapping; Web keeps the
                                // ChartUrl as produced.
                                if (DeliveryFormat == ReportDeliveryFormat.EmailHtml)
                                {
                                    string physicalFileName = Path.Combine(Constants.PhysicalChartImagesPathNS, rri.ChartUrl);
                                    rri.ChartUrl = AddMapping(physicalFileName);
                                }
                                sbTempItem.Append("<div id='visualization_div' style='width: 100%; height: 240px;'></div>");
                                // Geographic chart engines get the extra ReportMap class on the
                                // chart div.
                                if (rri.TheReportItem.ChartRenderEngine == "GEO_COUNTRY" || rri.TheReportItem.ChartRenderEngine == "GEO_REGION")
                                {
                                    sbTempItem.Append("<div class='chart ReportMap'>");
                                }
                                else
                                {
                                    sbTempItem.Append("<div class='chart'>");
                                }
                                // Chart markup is produced for the current format, after ChartUrl
                                // may have been replaced above.
                                sbTempItem.Append(rri.GetChartHtmlCode(rri.Renderer.DeliveryFormat));
                                sbTempItem.Append("</div>");
                            }
                        }
                    }
                    if (rri.Renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || rri.Renderer.DeliveryFormat == ReportDeliveryFormat.Web)
                    {
                        // HTML wraps TableHtml in a table element and closes the report div opened
                        // above; other formats append TableHtml as is.
                        sbTempItem.AppendFormat("<table>{0}</table></div>", rri.TableHtml);
                    }
                    else
                    {
                        sbTempItem.Append(rri.TableHtml);
                    }
                }
            }
            catch (Exception ex)
            {
                // Failures are logged to the email report log only when it is enabled, then
                // rethrown with a fixed message and the original exception as InnerException, so
                // no partial section is returned.
                if (rri.SaveToEmailReportLog) Log.EmailReports.AddException(ex, LogLevels.FatalError);
                throw new Exception("There was a problem retrieving the information from the remote web server. Please contact support.", ex);
            }
            if (rri.SaveToEmailReportLog) Log.EmailReports.Add("      -- returning data from ReportRenderer.GenerateReportItem()", LogLevels.ExtremeDebug);
            // Each section ends with a space and CRLF, which separates sections appended in turn
            // to sbReport.
            toReturn.Append(sbTempItem + " \r\n");
            return toReturn.ToString();
        }

        /// <summary>
        /// Gets the report summary list.
        /// </summary>
        /// <param name="rri">The rri.</param>
        /// <returns></returns>
        private List<ListItem> GetReportSummaryList(ReportRenderItem rri)
        {
            // The date label and value come from the range after widening to whole periods for the
            // grouping: @Date for a single day, @DateRange otherwise.
            GetReportHeaderDateRangeText(rri.TheReportSettings.StartDate, rri.TheReportSettings.StopDate, rri.TheReportSettings.GroupBy, out var strReportHeaderDateText, out var strReportHeaderDateRange);
            // items and itemNames are parallel arrays, so the value at index i is labelled by the
            // resource named at index i and both must change together; CompetitorName is shown
            // under @Site.
            var items = new[]
            {
                strReportHeaderDateRange,
                rri.TheReportSettings.FilterSetName,
                rri.TheReportSettings.SpiderFilter,
                rri.TheReportSettings.InteractiveFileName,
                rri.TheReportSettings.SearchEngineName,
                rri.TheReportSettings.CompetitorName,
                rri.TheReportSettings.KeywordText,
                rri.TheReportSettings.ServerName
            };
            var itemNames = new[]
            {
                strReportHeaderDateText,
                "@FilterSet",
                "@Spider",
                "@Query",
                "@SearchEngine",
                "@Site",
                "@Keyword",
                "@Server"
            };
            var returnList = new List<ListItem>();
            // Only values with content become list entries, labelled with the resource text plus a
            // colon; e.g. FilterSetName Mobile yields the text "<@FilterSet text>:" and the value
            // Mobile.
            for (var i = 0; i < items.Length; i++)
            {
                if (items[i].HasValue()) returnList.Add(new ListItem($"{ResourceManager.GetGlobalResourceString(itemNames[i])}:", items[i]));
            }
            return returnList;
        }
    }

    /// <summary>
    /// Base class to render the report
    /// </summary>
    public class ReportRendererBase
    {
        /// <summary>
        /// Random suffix shared by every content id this renderer issues.
        /// </summary>
        private readonly string _mappingCode;
        /// <summary>
        /// All the Mappings from Local Path -> CID (Content ID) for Email Images
        /// </summary>
        public readonly Dictionary<string, string> ImageMappingsLocalToCid = new Dictionary<string, string>();
        /// <summary>
        /// The format in which the report is delivered
        /// </summary>
        public ReportDeliveryFormat DeliveryFormat;
        /// <summary>
        /// Per Site Setting:  Flag To Show any Charts In This Report.
        /// </summary>
        public bool ShowCharts = true;

        /// <summary>
        /// Initializes this instance.
        /// </summary>
        protected ReportRendererBase()
        {
            // Two non-negative random ints written as eight hex digits each, e.g.
            // 1A2B3C4D.05F6E7D8.
            var random = new Random();
            _mappingCode = $"{random.Next():X8}.{random.Next():X8}";
        }

        /// <summary>
        /// Writes a fully rendered report 
        /// </summary>
        /// <param name="sbReport">The sb report.</param>
        /// <param name="results">The results.</param>
        /// <param name="reportRequestData">The report settings.</param>
        public virtual void WriteReportResults(StringBuilder sbReport, QueryDataReturn[] results, ReportRequestInfo reportRequestData)
        {
        }

        /// <summary>
        ///     Add The Physical Filename To Map Between Local Path And Content ID... If the localName already exists, return what it
        ///     was mapped to
        ///     For Later Use.
        /// </summary>
        /// <param name="physicalfilename">Local BMP Name</param>
        /// <returns>Content ID Mapped To Local BMP Name</returns>
        protected string AddMapping(string physicalfilename)
        {
            // A path that is already mapped returns its existing content id, so one chart file
            // used twice gets one id.
            var strMapped = ImageMappingsLocalToCid.GetValueOrDefault(physicalfilename);
            if (strMapped == null)
            {
                strMapped = $"cid:ATT{ImageMappingsLocalToCid.Count}{Path.GetExtension(physicalfilename)}@{_mappingCode}";
                ImageMappingsLocalToCid[physicalfilename] = strMapped;
            }
            return strMapped;
        }

        /// <summary>
        /// Returns a listing of parameters/values to be shown above report in list form
        /// </summary>
        /// <param name="reportSummaryList"></param>
        /// <param name="reportTitle"></param>
        /// <param name="groupBy"></param>
        /// <returns></returns>
        protected string GetReportItemHeaderHtml(List<ListItem> reportSummaryList, string reportTitle, string groupBy)
        {
            var groupString = GroupStringForTitle(groupBy);
            var stringBuilder = new StringBuilder();
            // The title and each summary value are HTML-encoded; the grouping suffix and the
            // labels are inserted as they are.
            stringBuilder.Append($"<h2 class='report-name'>{HttpUtility.HtmlEncode(reportTitle)} <small>{groupString}</small></h2>");
            stringBuilder.Append("<h3 class='report-params'>");
            if (reportSummaryList.Count > 0)
            {
                foreach (var item in reportSummaryList)
                {
                    stringBuilder.Append($"<span>{item.Text} {HttpUtility.HtmlEncode(item.Value)}</span>");
                }
            }
            stringBuilder.Append("</h3>");
            return stringBuilder.ToString();
        }

        private static string GroupStringForTitle(string groupBy)
        {
            var groupByString = "";
            // Matching ignores case; a null groupBy makes ToLowerInvariant throw, and any value
            // not listed leaves the suffix empty.
            switch (groupBy.ToLowerInvariant())
            {
                case "weekly":
                    groupByString = GlobalStrings.Week;
                    break;
                case "daily":
                    groupByString = GlobalStrings.Day;
                    break;
                case "hourly":
                    groupByString = GlobalStrings.Hour;
                    break;
                case "monthly":
                    groupByString = GlobalStrings.Month;
                    break;
                case "quarterly":
                    groupByString = GlobalStrings.Quarter;
                    break;
                case "dayofweek":
                    groupByString = GlobalStrings.DayOfWeek;
                    break;
            }
            // The suffix format is applied only when a grouping label was found, so ungrouped
            // reports show no suffix.
            if (groupByString.HasValueTrimmed()) groupByString = string.Format(GlobalStrings.ReportTitleGroupingSuffix, groupByString);
            return groupByString;
        }

        /// <summary>
        /// Gets the report item header plain text.
        /// </summary>
        /// <param name="reportSummaryList">The report summary list.</param>
        /// <param name="reportTitle">The report title.</param>
        /// <param name="groupBy">The group by.</param>
        /// <returns></returns>
        protected string GetReportItemHeaderPlainText(List<ListItem> reportSummaryList, string reportTitle, string groupBy)
        {
            var groupString = GroupStringForTitle(groupBy);
            var stringBuilder = new StringBuilder();
            // Plain-text header: title and suffix on one line, then one line per summary item;
            // values are still HTML-encoded.
            stringBuilder.AppendFormat("{0} {1} \r\n", reportTitle, groupString);
            foreach (var item in reportSummaryList)
            {
                stringBuilder.AppendFormat("{0} {1} \r\n", item.Text, HttpUtility.HtmlEncode(item.Value));
            }
            return stringBuilder.ToString();
        }

        /// <summary>
        /// Gets the report header date range text.
        /// </summary>
        /// <param name="startDate">The start date.</param>
        /// <param name="endDate">The end date.</param>
        /// <param name="groupBy">The group by.</param>
        /// <param name="dateRangeName">Name of the date range.</param>
        /// <param name="dateRangeValue">The date range value.</param>
        protected void GetReportHeaderDateRangeText(DateTime startDate, DateTime endDate, string groupBy, out string dateRangeName, out string dateRangeValue)
        {

            // Dates are first widened to whole periods for the grouping, so the header shows the
            // range the grouped rows cover.
            DateRangeByGroup(startDate, endDate, groupBy, out startDate, out endDate);

            // Only the date parts are compared, so a range within one day uses the single-date
            // label.
            if (startDate.Date == endDate.Date)
            {
                dateRangeName = "@Date";
                dateRangeValue = startDate.ToShortDateString();
            }
            else
            {
                dateRangeName = "@DateRange";
                dateRangeValue = string.Format(GlobalStrings.DateRangeValue, startDate.ToShortDateString(), endDate.ToShortDateString());
            }
        }

        private void DateRangeByGroup(DateTime startDate, DateTime endDate, string groupBy, out DateTime oStartDate, out DateTime oEndDate)
        {
            DateTime tmpDateTime;
            // Unlisted groupings, including daily and hourly, keep the given dates; groupBy must
            // not be null.
            switch (groupBy.ToLowerInvariant())
            {
                case "monthly":
                    // The end becomes one day before the date one month after endDate's
                    // YearAndMonth value.
                    oStartDate = startDate.YearAndMonth();
                    // grab to next year and month
                    tmpDateTime = endDate.YearAndMonth();
                    tmpDateTime = tmpDateTime.AddMonths(1);
                    oEndDate = tmpDateTime.AddDays(-1);
                    break;
                case "weekly":
                    // The end is six days after the Sunday that BackToWeekday returns for endDate.
                    oStartDate = startDate.BackToWeekday(DayOfWeek.Sunday);
                    tmpDateTime = endDate.BackToWeekday(DayOfWeek.Sunday);
                    oEndDate = tmpDateTime.AddDays(6);
                    break;
                case "quarterly":
                    // The end is one day before the date three months after endDate's quarter
                    // start.
                    oStartDate = startDate.BackToQuarterStart();
                    // grab to next quarter
                    tmpDateTime = endDate.BackToQuarterStart();
                    tmpDateTime = tmpDateTime.AddMonths(3);
                    oEndDate = tmpDateTime.AddDays(-1);
                    break;
                default:
                    oStartDate = startDate;
                    oEndDate = endDate;
                    break;
            }
        }

        /// <summary>
        /// Each report must know how to generate the html code.  This method returns the object from a simple group by string
        /// </summary>
        /// <param name="groupBy"></param>
        /// <returns></returns>
        protected string GetGroupByValueText(string groupBy)
        {
            // Empty and "0" mean no grouping; otherwise the trimmed name gets an @ prefix as a
            // resource key, e.g. "Daily " looks up @Daily.
            if (groupBy.HasValue() && groupBy != "0") return ResourceManager.GetGlobalResourceString($"@{groupBy.Trim()}");
            return "";
        }

        /// <summary>
        /// Returns the server name
        /// </summary>
        /// <param name="serverId"></param>
        /// <returns></returns>
        protected string GetServerNameText(int serverId)
        {
            // Server id 0 stands for all servers; other ids are looked up and their name is
            // HTML-encoded.
            if (serverId == 0) return GlobalStrings.All;
            var configServer = ConfigServer.GetOne(serverId);
            return HttpUtility.HtmlEncode(configServer.Name);
        }
    }

    /// <summary>
    /// Class for populate data to report
    /// </summary>
    public class ReportRenderItem : ReportRenderItemBase
    {
        /// <summary>
        /// The build arguments are created once and hold this item, so column renderers can reach
        /// its settings and results.
        /// </summary>
        private readonly TableRendering.ColumnRendererBuildArgs _args;
        private readonly ConfigSite _site;
        private readonly ConfigUser _user;
        /// <summary>
        /// Reference to owning report renderer item
        /// </summary>
        public readonly ReportRenderer Renderer;

        /// <summary>
        /// Initializes this instance.
        /// </summary>
        /// <param name="renderer">The Renderer.</param>
        /// <param name="reportSettings">The report settings.</param>
        /// <param name="site">The site.</param>
        /// <param name="user">The user.</param>
        public ReportRenderItem(ReportRenderer renderer, ReportSettings reportSettings, ConfigSite site, ConfigUser user)
        {
            Renderer = renderer;
            TheReportSettings = reportSettings;
            _user = user;
            _site = site;
            // The report item is looked up only for a non-empty ReportItemId; callers may replace
            // it afterwards, as the interactive path does.
            if (TheReportSettings.ReportItemId != "") TheReportItem = ConfigFileLoader.ReportConfig.GetReportItem(TheReportSettings.ReportItemId);
            _args = new TableRendering.ColumnRendererBuildArgs
            {
                site = _site,
                user = _user,
                rri = this
            };
        }

        /// <summary>
        /// Generates the table html and the earth html
        /// </summary>
        public void RenderObjects()
        {
            // Outputs are reset on each call, so a previous render's table or chart does not carry
            // over.
            TableHtml = "";
            ChartUrl = "";
            // A null table or zero rows marks the set empty, and chart and table generation are
            // skipped.
            IsResultSetEmpty = !(ResultData != null && ResultData.Rows.Count > 0);
            if (IsResultSetEmpty) return;
            // The chart is generated before the table; whether it is shown also depends on the
            // renderer's ShowCharts flag in GenerateReportItem.
            if (CheckIfGenerateChart(_user, TheReportSettings.IsSeo, TheReportSettings.ReportItemId)) GenerateChart(_args, Renderer, StandardColors);
            GenerateTableInternal(_args, Renderer);
        }

        /// <summary>
        /// Check if generate the chart
        /// </summary>
        /// <param name="user">The RalveLia User</param>
        /// <param name="isSeo">The report item is seo report item</param>
        /// <param name="reportItemId">The report item id</param>
        /// <returns></returns>
        public static bool CheckIfGenerateChart(ConfigUser user, bool isSeo, string reportItemId)
        {
            // No user means charts are allowed and non-SEO reports follow the user's ShowCharts.
            // SEO reports follow SeoChartVisibility: VisualizationForTrend allows charts only for
            // ids containing trend (e.g. seo_rank_trend gives true, seo_rank false), and other
            // options allow them.
            if (user == null) return true;
            if (!isSeo) return user.ShowCharts;
            switch (user.SeoChartVisibility)
            {
                case RalveLia.Config.SEO.SeoChartViewOption.NoVisualizations: return false;
                case RalveLia.Config.SEO.SeoChartViewOption.VisualizationForTrend: return reportItemId.Trim().ContainsInvariant("trend");
                default: return true;
            }
        }
    }
}
