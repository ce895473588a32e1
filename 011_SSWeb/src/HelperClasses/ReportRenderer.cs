/*
 * Renders report query results into one shared text buffer, either as HTML for web pages and HTML
 * email or as plain text. WriteReportResults is the entry point: it routes each settings/result
 * pair by request type to the standard or interactive writer. Each writer wraps the pair in a
 * ReportRenderItem carrying this renderer's user and site, loads the results and hands it to
 * GenerateReportItem. GenerateReportItem appends the item's header, chart and table to the buffer
 * in call order. State carries across items: IsEmptyResultSet and forceStandardCharts only change
 * one way, and email chart paths collect in the base class's image mapping table.
 */
namespace SSWeb.HelperClasses
{
    using System;
    using System.IO;
    using System.Web.UI;
    using System.Web.UI.WebControls;
    using System.Text;
    using System.Collections.Generic;

    using RalveLia.Config;
    using RalveLia.Config.V3;
    using RalveLia.Config.Remoting.Interfaces; using RalveLia.Config.Remoting.POCO;
    using EvbeDex.Common;

    using SSWeb.HelperClasses.Utility;
    using RalveLia.Config.Admin;

    // This class controls rendering a set of report items to a table or set of tables
    public class ReportRenderer : ReportRendererBase {
        /// <summary>
        /// Set to true by GenerateReportItem when an item id contains "GEO". Nothing here resets
        /// it, so it stays set for every later item rendered by this instance.
        /// </summary>
        public bool forceStandardCharts;
        /// <summary>
        /// Copied onto each ReportRenderItem before rendering. When true, progress steps and
        /// exceptions are traced to the detailed email report log.
        /// </summary>
        public bool SaveToEmailReportLog = false;

        // Member variables
        public bool IsEmptyResultSet = true;
        /// <summary>
        /// When false, charts are left out of HTML output even if an item produced a chart URL.
        /// </summary>
        public bool ShowCharts = true;
        /// <summary>
        /// Handed to every ReportRenderItem this renderer creates; the site's name also appears in
        /// each item header.
        /// </summary>
        ConfigUser user;
        ConfigSite site;

        public ReportRenderer(Page page, ConfigUser user, ConfigSite site)
            : base(page) {
            this.user = user;
            this.site = site;
        }

        /// <summary>
        /// Without a request GUID, only the no-report message is appended. Favorite, ReportItem and
        /// Interactive requests read results[0], so results needs at least one entry for them.
        /// Custom and Standard pair multiReportSettings with results by index and stop at the
        /// shorter array; for example, three settings and two results render two items. A type not
        /// listed in the switch appends nothing.
        /// </summary>
        public void WriteReportResults(StringBuilder sbReport, QueryDataReturn[] results, ReportRequestInfo reportRequestData) {
            if (!reportRequestData.requestGuid.HasValue()) {
                sbReport.Append(ResourceManager.GetGlobalResourceString("@NoReport"));
                return;
            }

            switch (reportRequestData.type) {
                // A favorite's own settings decide between the interactive path and the
                // report-item path.
                case ReportTypes.Favorite:
                    if (reportRequestData.reportSettings.IsInteractive)
                        WriteInteractiveReportResults(sbReport, reportRequestData.reportSettings, results[0]);
                    else
                        WriteReportItemReportResults(sbReport, results, reportRequestData);
                    break;
                case ReportTypes.ReportItem:
                    WriteReportItemReportResults(sbReport, results, reportRequestData);
                    break;
                case ReportTypes.Interactive:
                    WriteInteractiveReportResults(sbReport, reportRequestData.reportSettings, results[0]);
                    break;
                // Each custom entry picks its own writer, so interactive and standard items can be
                // mixed in one report, in the order given.
                case ReportTypes.Custom:
                    for (int i = 0; i < reportRequestData.multiReportSettings.Length; ++i) {
                        if (i >= results.Length) break;
                        if (reportRequestData.multiReportSettings[i].IsInteractive)
                            WriteInteractiveReportResults(sbReport, reportRequestData.multiReportSettings[i], results[i]);
                        else
                            WriteReportResults(sbReport, reportRequestData.multiReportSettings[i], results[i]);
                    }
                    break;
                case ReportTypes.Standard:
                    for (int i = 0; i < reportRequestData.multiReportSettings.Length; ++i) {
                        if (i >= results.Length) break;
                        WriteReportResults(sbReport, reportRequestData.multiReportSettings [i], results [i]);
                    }
                    break;
            }
        }

        /// <summary>
        /// SEO settings render every multiReportSettings entry paired by index with results.
        /// Otherwise only reportSettings is rendered, with results[0].
        /// </summary>
        void WriteReportItemReportResults(StringBuilder sbReport, QueryDataReturn[] results, ReportRequestInfo reportRequestData) {
            if (reportRequestData.reportSettings.IsSeo) {
                // For SEO, many report items are requested, not just one
                for (int i = 0; i < reportRequestData.multiReportSettings.Length; ++i) {
                    if (i >= results.Length) break;
                    WriteReportResults(sbReport, reportRequestData.multiReportSettings [i], results [i]);
                }
                return;
            }

            WriteReportResults(sbReport, reportRequestData.reportSettings, results[0]);
        }

        /// <summary>
        /// Shared path for one standard item. The render item gets this renderer, user and site,
        /// loads the query results, and its generated markup is appended to the end of sbReport.
        /// </summary>
        void WriteReportResults(StringBuilder sbReport, ReportSettings reportSettings, QueryDataReturn results) {
            ReportRenderItem rri = new ReportRenderItem(this, reportSettings);
            rri.user = user;
            rri.site = site;

            // Load the result set of the report item
            rri.LoadReportResults(results);

            // Add it to the main table
            sbReport.Append(GenerateReportItem(rri));
        }

        /// <summary>
        /// Works like the standard writer, except the report definition is looked up by
        /// ReportIDForHelp. That definition is assigned to rri.ri after the results load, so
        /// GenerateReportItem uses it when it falls back to the definition's title resource.
        /// </summary>
        void WriteInteractiveReportResults(StringBuilder sbReport, ReportSettings reportSettings, QueryDataReturn results) {
            // Look up report item object
            ReportItem ri = Global.ReportConfig.GetReportItem(reportSettings.ReportIDForHelp);

            ReportRenderItem rri = new ReportRenderItem(this, reportSettings);
            rri.user = user;
            rri.site = site;

            // Load the result set of the report item
            rri.LoadReportResults(results);

            // override the report item
            rri.ri = ri;

            // Add it to the main table
            sbReport.Append(GenerateReportItem(rri));
        }

        /// <summary>
        /// Builds the markup for one item. RenderObjects must run before the title, the emptiness
        /// flag, the chart URL and the table HTML are read. Empty results give the header plus a
        /// no-data notice in HTML formats, or just the notice line in other formats. Non-empty
        /// results give the header, an optional chart and the table. Any exception is rethrown
        /// wrapped in a generic message, with the original as the inner exception.
        /// </summary>
        string GenerateReportItem(ReportRenderItem rri) {
            // Contains is case-sensitive, so only an uppercase "GEO" in the id sets the flag.
            if (rri.settings.reportItemId.Contains("GEO")) {
                forceStandardCharts = true;
            }

            // Generate the HTML for the various controls related to the reportitem
            StringBuilder sbReportItemHtml = new StringBuilder();
            try {

                rri.SaveToEmailReportLog = this.SaveToEmailReportLog;

                if (rri.SaveToEmailReportLog)
                    Log.Trace("      -- Done querying, rendering objects", "EmailReports_detailed.log", -100, "Debugging", 0);

                rri.RenderObjects();

                if (rri.SaveToEmailReportLog)
                    Log.Trace("      -- Done rendering objects, drawing", "EmailReports_detailed.log", -100, "Debugging", 0);

                // A non-empty nameOverride wins; otherwise the title comes from the report item's
                // title resource.
                string reportItemTitle = rri.settings.nameOverride;
                if(!reportItemTitle.HasValue())
                    reportItemTitle = ResourceManager.GetGlobalResourceString(rri.ri.TitleResourceName);
                // The header is built once, before the empty check, because both branches use it.
                string reportItemHeaderHtml = GetReportItemHeaderHtml(rri.site.Name, GetReportSummaryList(rri), reportItemTitle);

                if (rri.isResultSetEmpty) {
                    if (rri.Renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || rri.Renderer.DeliveryFormat == ReportDeliveryFormat.HTML) {
                        sbReportItemHtml.Append(reportItemHeaderHtml);
                        sbReportItemHtml.AppendFormat("<br /><div class='NoItems'>{0}</div><br><br><br>", ResourceManager.GetGlobalResourceString("@ReportItem_NoData"));
                    } else
                        sbReportItemHtml.AppendFormat(ResourceManager.GetGlobalResourceString("@ReportItem_NoData") + Environment.NewLine);
                } else {
                    IsEmptyResultSet = false;

                    // write header, including which date and the "favorites" link
                    if (rri.Renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || rri.Renderer.DeliveryFormat == ReportDeliveryFormat.HTML) {
                        sbReportItemHtml.Append(reportItemHeaderHtml);
                        // The Report div opened here is closed by the table markup appended
                        // further down, so the two HTML branches must stay paired.
                        sbReportItemHtml.AppendFormat("<div class=\"Report\" id=\"{0}\"> ", rri.settings.reportItemId);
                    } else if (rri.Renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText)
                        sbReportItemHtml.AppendFormat("{0}{1} {0}", Environment.NewLine,  reportItemTitle); // Email text body

                    // Add chart, if any
                    if (rri.chartUrl != "") {
                        // Charts go only into the two HTML formats; plain text and any other
                        // format skip this block.
                        if (rri.Renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || rri.Renderer.DeliveryFormat == ReportDeliveryFormat.HTML) {
                            if (ShowCharts) {
                                // For HTML email, the chart file name is turned into a physical
                                // path under the application's Temp folder. AddMapping then
                                // replaces it with a cid: reference, the form HTML mail uses for
                                // images carried inside the message. For example, the first chart
                                // abc.png becomes cid:ATT0.png@ followed by MappingCode.
                                if (DeliveryFormat == ReportDeliveryFormat.EmailHtml) {
                                    // Email charts are temp-stored as GUID names, like all other charts are
                                    string physicalTempPath = Path.Combine(EvbeDex.Web.WebPath.PhysicalAppPath, "Temp");
                                    string chartPhysFile = Path.Combine(physicalTempPath, rri.chartUrl);
                                    rri.chartUrl = AddMapping(chartPhysFile);
                                }

                                sbReportItemHtml.Append("<div class='ReportChart'>");
                                sbReportItemHtml.Append(rri.GetChartHTMLCode());
                                sbReportItemHtml.Append("</div>");
                            }
                        }
                    }

                    // add report table
                    if (rri.Renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || rri.Renderer.DeliveryFormat == ReportDeliveryFormat.HTML) {
                        // The closing div ends the Report div opened with the header. Other
                        // formats take the table text exactly as produced.
                        sbReportItemHtml.AppendFormat("<table class='ReportTable'>{0}</table></div>", rri.tableHtml);
                    } else {
                        sbReportItemHtml.Append(rri.tableHtml);
                    }
                }
            } catch (Exception ex) {
                if (rri.SaveToEmailReportLog)
                    Log.Trace(ex.ToString() , "EmailReports_detailed.log", -100, "Debugging", 0);

                    // This message may be shown to the user, so the original details are kept
                    // only as the inner exception.
                    throw new Exception("There was a problem retrieving the information from the remote web server. Please contact support.", ex);
            }

            if (rri.SaveToEmailReportLog)
                Log.Trace("      -- returning data from ReportRenderer.GenerateReportItem()", "EmailReports_detailed.log", -100, "Debugging", 0);

            // Every item ends with a space and a line break, so consecutive items in the same
            // buffer stay separated.
            return sbReportItemHtml.ToString() + " " + Environment.NewLine;
        }

        /// <summary>
        /// Builds the label/value pairs shown under the item title. The two arrays are matched by
        /// index and must keep the same length and order; a pair is kept only when its value has
        /// text. For example, a one-day report with only FilterSetName "Main" set yields two
        /// entries: the date label with the short date, and the filter-set label with "Main".
        /// Unlike the base class version, this one also lists the keyword.
        /// </summary>
        List<ListItem> GetReportSummaryList(ReportRenderItem rri) {
            string dateRangeName, dateRangeValue;
            GetReportHeaderDateRangeText(rri.settings.startDate, rri.settings.stopDate, out dateRangeName, out dateRangeValue);
            string groupByText = GetGroupByValueText(rri.settings.GroupBy);

            // Create a list of report header options
            string[] reportItemHeaderValues = new string[] {
                    dateRangeValue,
                    rri.settings.FilterSetName,
                    rri.settings.SpiderFilter,
                    rri.settings.InteractiveFileName,
                    groupByText,
                    rri.settings.SearchEngineName,
                    rri.settings.CompetitorName,
                    rri.settings.KeywordText,
                    rri.settings.ServerName
                };

            string[] reportItemHeaderGlobalStrings = new string[] {
                    dateRangeName,
                    "@FilterSetWithColon",
                    "@SpiderWithColon",
                    "@FilePathWithColon",
                    "@GroupByWithColon",
                    "@SearchEngineWithColon",
                    "@CompetitorNameWithColon",
                    "@KeywordWithColon",
                    "@ServerWithColon",
                    };

            List<ListItem> options = new List<ListItem>();
            for (int i = 0; i < reportItemHeaderValues.Length; ++i)
                if (reportItemHeaderValues[i].HasValue())
                    options.Add(new ListItem(GlobalString(reportItemHeaderGlobalStrings[i]), reportItemHeaderValues[i]));
            return options;
        }
    }
}
