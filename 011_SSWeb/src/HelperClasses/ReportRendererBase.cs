/*
 * Holds the state and helpers shared by report renderers: the delivery format, a random mapping
 * code per instance, and a table from local image files to cid: references for email. The helpers
 * turn report settings into display text for the date range, group-by and server name, and build
 * the HTML header block shown above each report item. A derived renderer calls these while it
 * generates items. The mapping table fills as charts are added and remains readable through the
 * public ImageMappingsLocalToCID field.
 */
namespace SSWeb.HelperClasses
{
    using System;
    using System.Web;
    using System.IO;
    using System.Text;
    using System.Web.UI;
    using System.Web.UI.WebControls;
    using System.Collections;
    using System.Collections.Generic;

    using HelperClasses.Utility;
    using HelperClasses.Statistics;
    using HelperClasses.ControlHelper;
    using RalveLia.Data;
    using RalveLia.Config;
    using RalveLia.Config.V3;
    using RalveLia.Config.V3.Extensions;
    using RalveLia.Config.Remoting.Interfaces; using RalveLia.Config.Remoting.POCO;
    using StockCharts;
    using EvbeDex.Common;
    using RalveLia.Config.Admin;

    public class ReportRendererBase {
        /// <summary>
        /// Read by the derived renderer to choose between HTML, HTML email and plain-text output.
        /// </summary>
        public ReportDeliveryFormat DeliveryFormat;
        public string MappingCode;
        public string FirstReportTitle;
        public string FirstReportSubTitle;

        protected Page page;
        /// <summary>
        /// Keys are physical file paths and values are the cid: strings handed out by AddMapping;
        /// each path appears at most once.
        /// </summary>
        public Hashtable ImageMappingsLocalToCID = new Hashtable();

        public ReportRendererBase(Page page) {
            this.page = page;

            // Random.Next returns a non-negative int, and X8 pads each value to eight hex digits.
            // For example, the values 42 and int.MaxValue give 0000002A.7FFFFFFF.
            Random rnd = new Random();
            MappingCode = String.Format("{0:X8}.{1:X8}", rnd.Next(), rnd.Next());
        }

        /// <summary>
        /// Returns the same reference for repeated calls with one path. A new path is numbered by
        /// the table's size before insertion, so references run 0, 1, 2 in order of first use. For
        /// example, the first Temp\x.png becomes cid:ATT0.png@ followed by MappingCode.
        /// </summary>
        public string AddMapping(string physicalfilename) {
            object mapping = ImageMappingsLocalToCID[physicalfilename];
            if (mapping == null) {
                mapping = string.Format("cid:ATT{0}{1}@{2}",
                    ImageMappingsLocalToCID.Count,
                    Path.GetExtension(physicalfilename),
                    MappingCode);
                ImageMappingsLocalToCID[physicalfilename] = mapping;
            }
            return (string)mapping;
        }

        /// <summary>
        /// The first table holds the title and, in brackets, the site name. The second table of
        /// option rows is added only when the summary list is not empty, so an item with no options
        /// shows just the title row.
        /// </summary>
        protected string GetReportItemHeaderHtml(string siteName, List<ListItem> reportSummaryList, string reportTitle) {
            StringBuilder repHeaderHtml = new StringBuilder();

            repHeaderHtml.Append("<div class=\"ReportOptionsTitleBar\">");

            repHeaderHtml.Append("<div class=\"ReportOptionSection\"><table class=\"ReportOptionSection\">");
            // The site name is inserted without HTML encoding. The title and the option values
            // below are encoded.
            repHeaderHtml.AppendFormat("<tr><td class=\"ReportTitle\">{0}</td><td class=\"ReportSubTitle\">({1})</td></tr>", HttpUtility.HtmlEncode(reportTitle), siteName);
            repHeaderHtml.Append("</table></div>");

            if (reportSummaryList.Count > 0) {
                repHeaderHtml.Append("<div class=\"ReportOptionSection\"><table class=\"ReportOptionSection\">");
                foreach (ListItem reportOption in reportSummaryList)
                    repHeaderHtml.AppendFormat("<tr><td class=\"ReportItemOptionLabel\">{0}</td><td>{1}</td></tr>", reportOption.Text, HttpUtility.HtmlEncode(reportOption.Value));
                repHeaderHtml.Append("</table></div>");
            }

            repHeaderHtml.Append("</div>");
            return repHeaderHtml.ToString();
        }

        /// <summary>
        /// Pairs each non-empty setting value with its label resource by index, without the keyword
        /// row the derived class adds. Both arrays hold eight entries and must stay aligned.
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
                    "@ServerWithColon"
                };

            List<ListItem> options = new List<ListItem>();
            for (int i = 0; i < reportItemHeaderValues.Length; ++i)
                if (reportItemHeaderValues[i].HasValue())
                    options.Add(new ListItem(GlobalString(reportItemHeaderGlobalStrings[i]), reportItemHeaderValues[i]));
            return options;
        }

        /// <summary>
        /// Return the global resource string associated with resource look up string
        /// </summary>
        /// <param name="lookupStr"></param>
        /// <returns></returns>
        protected string GlobalString(string lookupStr) {
            return ResourceManager.GetGlobalResourceString(lookupStr);
        }

        /// <summary>
        /// Output the date or date range to report description
        /// </summary>
        protected void GetReportHeaderDateRangeText(DateTime startDate, DateTime endDate, out string dateRangeName, out string dateRangeValue) {
            // Only calendar dates are compared, so a report running from 09:00 to 17:00 on one day
            // shows a single date with the single-date label. Anything spanning more than one day
            // uses the range label and the DateRangeValue format with both short dates.
            if (startDate.Date == endDate.Date) {

                dateRangeName = "@DateWithColon";
                dateRangeValue = startDate.ToShortDateString();
                
                return;
            }

            dateRangeName = "@DateRangeWithColon";

            
            dateRangeValue = string.Format(GlobalStrings.DateRangeValue,
                startDate.ToShortDateString(),
                endDate.ToShortDateString());
        }

        /// <summary>
        /// Return the text description for the report group by column.
        /// </summary>
        /// <param name="groupBy"></param>
        /// <returns></returns>
        protected string GetGroupByValueText(string groupBy) {
            // An empty value or "0" gives an empty string, which the summary list then leaves out.
            // Any other value is trimmed and used as a resource key; for example, " Page " looks
            // up "@Page".
            if (groupBy.HasValue() && groupBy != "0")
                return GlobalString(string.Format("@{0}", groupBy.Trim()));
            return "";
        }

        protected string GetServerNameText(int serverId) {
            // Server id 0 shows the GlobalStrings.All text. Any other id is looked up, and that
            // server's name is HTML-encoded.
            if (serverId == 0)
                return GlobalStrings.All;
            else {
                ConfigServer srv = ConfigServer.GetOne(serverId);
                return HttpUtility.HtmlEncode(srv.Name);
            }
        }

    }
}
