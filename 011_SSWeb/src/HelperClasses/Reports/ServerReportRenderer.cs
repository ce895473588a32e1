using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Web.UI.WebControls;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.Remoting.POCO;
using RalveLia.Config.Utility.Logging;
using EvbeDex.Common;
using EvbeDex.Web;
using SSWeb.HelperClasses.Files;
using SSWeb.HelperClasses.TableRendering;

namespace SSWeb.HelperClasses.Reports
{
    /// <summary>
    /// Implementation of the ReportRendererBase for rendering reports from a remote web server
    /// </summary>
    public class ServerReportRenderer : ReportRendererBase
    {
        /// <summary>
        /// When true, will log the rendering process to the EmailReports log file
        /// </summary>
        public bool SaveToEmailReportLog = false;

        /// <summary>
        /// Renders the report item results as a string
        /// </summary>
        /// <param name="sbReport">The accumulating report StringBuilder</param>
        /// <param name="results">The data read from the remote web server</param>
        /// <param name="reportRequestData">The report settings</param>
        public override void WriteReportResults(StringBuilder sbReport, QueryDataReturn[] results, ReportRequestInfo reportRequestData)
        {
            // Should be one report item, and so one result set
            ServerReportRenderItem rri = new ServerReportRenderItem(this, reportRequestData.TheReportSettings);
            // Only the first result set is read, so results must hold at least one entry; an empty
            // array throws here before anything is appended.
            rri.LoadReportResults(results[0]);

            // The rendered item is appended to the shared report builder, so items appear in the
            // order this method is called.
            sbReport.Append(GenerateReportItem(rri)); 
        }

        /// <summary>
        /// Renders a report item from a report render item object
        /// </summary>
        /// <param name="rri">The report render item to turn into output</param>
        /// <returns></returns>
        private string GenerateReportItem(ServerReportRenderItem rri)
        {
            StringBuilder sbReportItem = new StringBuilder();

            try
            { 
                // The log flag is copied before rendering so the render item and the catch block
                // below agree on whether to log.
                rri.SaveToEmailReportLog = this.SaveToEmailReportLog;
                rri.RenderObjects();

                string title = rri.TheReportSettings.NameOverride;
                // An empty NameOverride falls back to the report item's localized title resource.
                if (!title.HasValue())
                    title = ResourceManager.GetGlobalResourceString(rri.TheReportItem.TitleResourceName);
                
                // The header is built for every case but only emitted for the HTML and View
                // formats; plain text uses the title line instead.
                string reportHeaderHtml = GetReportItemHeaderHtml(GetReportSummaryList(rri), title, rri.TheReportSettings.GroupBy);

                if (rri.IsResultSetEmpty)
                {
                    // Report has no data.
                    if (rri.Renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || rri.Renderer.DeliveryFormat == ReportDeliveryFormat.Web)
                    {
                        // Create report item html
                        sbReportItem.Append(reportHeaderHtml);

                        // Open report item div
                        sbReportItem.AppendFormat("<div class=\"report\" id=\"{0}\"> ", rri.TheReportSettings.ReportItemId);

                        // The no-data string is used as a format pattern with the localized title
                        // as argument {0}, and this literal also closes the report div opened just
                        // above.
                        sbReportItem.AppendFormat("<div class='NoItems'>" + GlobalStrings.ReportItem_NoData + "</div></div>",
                            ResourceManager.GetGlobalResourceString(rri.TheReportItem.TitleResourceName));
                    }
                    else
                    {
                        // Plain text delivery format.
                        sbReportItem.AppendFormat(GlobalStrings.ReportItem_NoData + "\r\n",
                            ResourceManager.GetGlobalResourceString(rri.TheReportItem.TitleResourceName));
                    }
                }
                else
                {
                    if (rri.Renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || rri.Renderer.DeliveryFormat == ReportDeliveryFormat.Web)
                    {
                        // Create report item html
                        sbReportItem.Append(reportHeaderHtml);
                        
                        // Open report item div
                        sbReportItem.AppendFormat("<div class=\"report\" id=\"{0}\"> ", rri.TheReportSettings.ReportItemId);
                    }
                    else if (rri.Renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText)
                    {
                        // In plain text the title is printed on its own line because there is no
                        // header HTML for this format.
                        sbReportItem.AppendFormat("\r\n{0} \r\n", title);
                    }

                    // RenderObjects resets ChartUrl to an empty string, so an empty value means no
                    // chart was produced.
                    if (rri.ChartUrl != "")
                    {
                        if (rri.Renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || rri.Renderer.DeliveryFormat == ReportDeliveryFormat.Web)
                        {
                            if (this.ShowCharts)
                            {
                                // For HTML email the chart file is embedded through a mapping, and
                                // ChartUrl is replaced with the returned reference before the
                                // chart markup is generated.
                                if (DeliveryFormat ==  ReportDeliveryFormat.EmailHtml)
                                {
                                    // Save chart image and create mapping for it in the alternateview collection.
                                    string imageFileName = Path.Combine(Constants.PhysicalChartImagesPathNS, rri.ChartUrl);
                                    string reference = AddMapping(imageFileName);
                                    rri.ChartUrl = reference;
                                }
                                // Generate Chart html
                                sbReportItem.Append("<div class='chart'>");
                                sbReportItem.Append(rri.GetChartHtmlCode(rri.Renderer.DeliveryFormat));
                                sbReportItem.Append("</div>");
                            }
                        }
                    }

                    // The closing div here pairs with the report div opened above for HTML and
                    // View; other formats get the table output as it stands.
                    if (rri.Renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || rri.Renderer.DeliveryFormat == ReportDeliveryFormat.Web)
                    {
                        // Generate table 
                        sbReportItem.AppendFormat("<table>{0}</table></div>", rri.TableHtml);
                    }
                    else
                    {
                        sbReportItem.Append(rri.TableHtml);
                    }
                }
            }
            catch (Exception e)
            {
                if (rri.SaveToEmailReportLog)
                    Log.EmailReports.AddException(e, EvbeDex.Common.Logging.LogLevels.Error);
                // This message may be shown to the user, so the original details are kept
                // only as the inner exception.
                throw new Exception("There was a problem retrieving the information from the remote web server. Please contact support.", e);
            }

            // A trailing space and line break separate this item from the next one in the
            // accumulated report.
            return sbReportItem + " \r\n";
        }

        /// <summary>
        /// Generate list item collection for report header object.
        /// </summary>
        /// <param name="rri">Representation of a rendered report item from the WindowsService</param>
        /// <returns></returns>
        private List<ListItem> GetReportSummaryList(ServerReportRenderItem rri)
        {
            string dateRangeHeaderText, dateRangeValueText, strGroupBy;
            // The date range header and value both come from the settings, and the header text
            // varies with GroupBy.
            GetReportHeaderDateRangeText(rri.TheReportSettings.StartDate, rri.TheReportSettings.StopDate, rri.TheReportSettings.GroupBy, out dateRangeHeaderText, out dateRangeValueText );
            strGroupBy = GetGroupByValueText(rri.TheReportSettings.GroupBy);

            string serverName = GetServerNameText(rri.ServerId);

            // values and headers are parallel arrays; an index in one must match the same index in
            // the other.
            string[] values = new[] { dateRangeValueText, strGroupBy, serverName };
            string[] headers = new[] { dateRangeHeaderText, "@GroupBy", "@Server" };
            
            List<ListItem> lstSummary = new List<ListItem>();
            for (int i = 0; i < values.Length; i++)
            {
                // Entries with an empty value are skipped, so the summary can hold anywhere from
                // zero to three rows.
                if (values[i].HasValue())
                    lstSummary.Add(new ListItem(ResourceManager.GetGlobalResourceString(headers[i]) + ":", values[i]));
            }

            return lstSummary;
        }
    }
}
