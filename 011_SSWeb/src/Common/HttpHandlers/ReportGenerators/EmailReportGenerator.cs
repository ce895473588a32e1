/*
 * Builds HTML email bodies for a generated report, with one fragment for each report item. Each
 * Prepare method walks the report items, gets a chart file path from RenderChartFile and builds an
 * inline-styled HTML table, and collects both in a GenerateEmailReportDefinititon. The PDF and CSV
 * variants also write the whole report to a temporary file and store its path in the same
 * definition. RenderFullEmailReport then turns the definition into a GeneratedEmailReport. That
 * result holds one HTML fragment per item, whose img tag points at its chart through a cid:
 * reference, plus the file paths paired with the file names used as those references.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Web;
using System.Web.UI;
using SSWeb.Common.HttpHandlers.JsonObjects;
using SSWeb.HelperClasses;
using System.Linq;

namespace SSWeb.Common.HttpHandlers.ReportGenerators
{
    public class EmailReportGenerator : ReportGeneratorBase
    {

        /// <summary>
        /// Intermediate result of the Prepare methods: the rendered parts for each report item plus
        /// optional temp file paths, all read by RenderFullEmailReport.
        /// </summary>
        public class GenerateEmailReportDefinititon
        {
            public class EmailReportParts
            {
                public string TableHtmlString { get; set; }
                /// <summary>
                /// Path returned by RenderChartFile; an empty or null value makes
                /// RenderFullEmailReport leave out the image block.
                /// </summary>
                public string ImageString { get; set; }
                /// <summary>
                /// Source item whose Properties supply the heading text and the date range.
                /// </summary>
                public ReportHandlerResult.ReportItem OriginalReportItems { get; set; }
            }

            /// <summary>
            /// Only PrepareReportDataWithPdf sets this; when it stays null, the PDF fields of the
            /// result stay null too.
            /// </summary>
            public string TempPdfFileString { get; set; }
            /// <summary>
            /// Only PrepareReportDataWithCsv sets this; when it stays null, the CSV fields of the
            /// result stay null too.
            /// </summary>
            public string TempCsvFileString { get; set; }

            public List<EmailReportParts> ReportParts = new List<EmailReportParts>();
        }

        /// <summary>
        /// Final output, where each cid name is the file-name part of the matching path.
        /// </summary>
        public class GeneratedEmailReport
        {

            public class CompletedEmailReport
            {
                /// <summary>
                /// Same string as the one after cid: in ChartRenderedHtml, so the fragment and its
                /// chart file can be paired.
                /// </summary>
                public string ChartCidReference { get; set; }
                public string ChartFilePath { get; set; }
                public string ChartRenderedHtml { get; set; }
            }
            /// <summary>
            /// Null when no PDF was produced, and likewise for the CSV pair below.
            /// </summary>
            public string TempPdfFileCidRef { get; set; }
            public string TempPdfFilePath { get; set; }
            public string TempCsvFileCidRef { get; set; }
            public string TempCsvFilePath { get; set; }
            public List<CompletedEmailReport> CompletedEmailReports = new List<CompletedEmailReport>();
        }


        /// <summary>
        /// Items are processed in ReportItems order, which also sets the order of
        /// CompletedEmailReports; no PDF or CSV file is produced here.
        /// </summary>
        public static GeneratedEmailReport PrepareReportData(ReportHandlerResult generatedReport)
        {
            var tempReportDefinition = new GenerateEmailReportDefinititon();

            foreach (var tempReportInParts in generatedReport.ReportItems)
            {
                // Fixed arguments 800 and 1.5f; the returned string is treated downstream as a
                // file path.
                var tempChartFileLocation = RenderChartFile(tempReportInParts, 800, 1.5f);
                tempReportDefinition.ReportParts.Add
                (
                    new GenerateEmailReportDefinititon.EmailReportParts
                    {
                        ImageString = tempChartFileLocation,
                        TableHtmlString = RenderEmailTable(tempReportInParts),
                        OriginalReportItems = tempReportInParts
                    }
                );
            }

            var tempFullReport = RenderFullEmailReport(tempReportDefinition);

            return tempFullReport;
        }

        /// <summary>
        /// Same part building as PrepareReportData, plus a temporary PDF of the whole report.
        /// </summary>
        public static GeneratedEmailReport PrepareReportDataWithPdf(ReportHandlerResult generatedReport)
        {
            var tempReportDefinition = new GenerateEmailReportDefinititon();

            foreach (var tempReportInParts in generatedReport.ReportItems)
            {
                var tempChartFileLocation = RenderChartFile(tempReportInParts, 800, 1.5f);
                tempReportDefinition.ReportParts.Add
                (
                    new GenerateEmailReportDefinititon.EmailReportParts
                    {
                        ImageString = tempChartFileLocation,
                        TableHtmlString = RenderEmailTable(tempReportInParts),
                        OriginalReportItems = tempReportInParts
                    }
                );
            }
            
            // Must be set before RenderFullEmailReport runs, since that method reads
            // TempPdfFileString to fill the PDF fields.
            tempReportDefinition.TempPdfFileString = PdfReportGenerator.RenderReportToTempFile(generatedReport);

            var tempFullReport = RenderFullEmailReport(tempReportDefinition);
            return tempFullReport;
        }

        /// <summary>
        /// Same part building as PrepareReportData, plus a temporary CSV of the whole report.
        /// </summary>
        public static GeneratedEmailReport PrepareReportDataWithCsv(ReportHandlerResult generatedReport)
        {
            var tempReportDefinition = new GenerateEmailReportDefinititon();

            foreach (var tempReportInParts in generatedReport.ReportItems)
            {
                var tempChartFileLocation = RenderChartFile(tempReportInParts, 800, 1.5f);
                tempReportDefinition.ReportParts.Add
                (
                    new GenerateEmailReportDefinititon.EmailReportParts
                    {
                        ImageString = tempChartFileLocation,
                        TableHtmlString = RenderEmailTable(tempReportInParts),
                        OriginalReportItems = tempReportInParts
                    }
                );
            }

            // Set before rendering so the CSV path and cid name reach the result.
            tempReportDefinition.TempCsvFileString = CsvReportGenerator.RenderReportToTempCsvFile(generatedReport);

            var tempFullReport = RenderFullEmailReport(tempReportDefinition);
            return tempFullReport;
        }

        /// <summary>
        /// Returns a standalone HTML table string styled only inline: a header row of visible
        /// column labels, one row per data row, then footer rows titled by the footer count.
        /// </summary>
        public static string RenderEmailTable(ReportHandlerResult.ReportItem report)
        {
            var content = new StringWriter();
            using (var writer = new HtmlTextWriter(content))
            {
                writer.Write("<table style=\"width:820px; border-collapse:collapse; border-top:none ; border-left:none; border-right:none; border-bottom: solid 1px #DDD; font-size: 12px !important;\">");
                writer.RenderBeginTag(HtmlTextWriterTag.Tr);
                foreach (var column in report.Columns)
                {
                    // Hidden columns get no header cell.
                    if(column.showInTable)
                    {
                        writer.Write("<th style=\"border-top:none ; border-left:none ; border-right:none; border-bottom: solid 1px #DDD; color: #666; font-weight: bold; vertical-align: bottom; line-height: auto; padding: 6px 9px;\">");
                        writer.Write(column.label);
                        writer.Write("</th>");
                    }
                }
                writer.RenderEndTag();
                
                // Counts written rows for striping: an even count gives a plain row and an odd
                // count gives a #F9F9F9 background, so row 0 is plain and row 1 is shaded.
                var dataStripeController = 0;

                foreach (var row in report.Rows)
                {
                    writer.Write("<tr>");

                    // Cells are matched to Columns by position, so Columns needs an entry for
                    // every data point position in a row.
                    var columnController = 0;

                    foreach (var cell in row.DataPoints)
                    {
                        var columnToBeProcessed = report.Columns[columnController];

                        // Position 0 is written without a showInTable check and has no right
                        // alignment; the last position drops the right border, and middle
                        // positions keep full borders.
                        if (columnController == 0)
                        {
                            //First
                            writer.Write(dataStripeController % 2 == 0 ? "<td style=\"border: solid 1px #DDD; border-left:none; padding: 3px 9px;\">" : "<td style=\"background-color: #F9F9F9; border: solid 1px #DDD; border-left:none; padding: 3px 9px;\">");
                            // Shows FormattedValue when it is non-empty, otherwise RawValue,
                            // HTML-encoded.
                            writer.Write(HttpUtility.HtmlEncode(cell.FormattedValue.IsNullOrEmpty() ? cell.RawValue : cell.FormattedValue));
                            writer.Write("</td>");
                        }
                        else if (columnController == report.Columns.Count - 1)
                        {
                            if(columnToBeProcessed.showInTable)
                            {
                                //Last
                                writer.Write(dataStripeController % 2 == 0 ? "<td align=\"right\" style=\"border: solid 1px #DDD; border-right:none; padding: 3px 9px;\">" : "<td align=\"right\" style=\"background-color: #F9F9F9; border-right:none; padding: 3px 9px;\">");
                                writer.Write(HttpUtility.HtmlEncode(cell.FormattedValue.IsNullOrEmpty() ? cell.RawValue : cell.FormattedValue));
                                writer.Write("</td>");
                            }
                        }
                        else
                        {
                            //Middle
                            if(columnToBeProcessed.showInTable)
                            {
                                writer.Write(dataStripeController % 2 == 0 ? "<td align=\"right\" style=\"border: solid 1px #DDD; padding: 3px 9px;\">" : "<td align=\"right\" style=\"background-color: #F9F9F9; padding: 3px 9px;\">");
                                writer.Write(HttpUtility.HtmlEncode(cell.FormattedValue.IsNullOrEmpty() ? cell.RawValue : cell.FormattedValue));
                                writer.Write("</td>");
                            }
                        }
                        columnController++;
                    }

                    dataStripeController++;
                    writer.Write("</tr>");
                }

                //Table footer/grid footer/report footer
                var tempFooterTotalTitles = GetFooterColumnTitles(report.Footers.Count);
                // Indexes the titles array; it is bounds-checked on use, so rows past the array
                // get an empty title.
                var tempFooterRowController = 0;
                foreach (var footerRow in report.Footers)
                {
                    //there are a tonna empty cells that need to not be rendered
                    if (footerRow.DataPoints.Count > 1)
                    {
                        var tempFooterColumnController = 0;
                        writer.Write("<tr>");
                        foreach (var footerCell in footerRow.DataPoints)
                        {
                            // Here even position 0 honours showInTable, and the column index
                            // advances whether or not the cell is written.
                            if (report.Columns[tempFooterColumnController].showInTable)
                            {
                                if (tempFooterColumnController == 0)
                                {
                                    writer.Write("<td align=\"left\" style=\"background-color: #EEE; color: #444; border: solid 1px #DDD; font-weight: bold; border-left:none; padding: 3px 9px;\">");
                                    // The first footer cell shows the row title in place of the
                                    // cell's own value.
                                    writer.Write("<b>" + (tempFooterRowController < tempFooterTotalTitles.Length ? tempFooterTotalTitles[tempFooterRowController] : string.Empty) + "</b>");
                                    writer.Write("</td>");

                                }
                                else
                                {
                                    writer.Write("<td align=\"right\" style=\"background-color: #EEE; color: #444; border: solid 1px #DDD; font-weight: bold; padding: 3px 9px;\">");
                                    // Footer values use FormattedValue only, with no fallback to
                                    // RawValue.
                                    writer.Write("<b>" + HttpUtility.HtmlEncode(footerCell.FormattedValue) + "</b>");
                                    writer.Write("</td>");
                                }
                            }
                            tempFooterColumnController += 1;
                        }
                    }

                    writer.Write("</tr>");
                    tempFooterRowController++;
                }

                writer.Write("</table>");
            }
            return content.ToString();
        }

        /// <summary>
        /// Builds one self-contained HTML fragment per part, in part order, then copies any PDF and
        /// CSV paths together with their file-name cid references.
        /// </summary>
        public static GeneratedEmailReport RenderFullEmailReport(GenerateEmailReportDefinititon reportsToEmail)
        {
            var tempParsedReports = new GeneratedEmailReport();

            foreach (var tempReportParts in reportsToEmail.ReportParts)
            {
                var tempFullEmailReport = new StringWriter();
                using (var writer = new HtmlTextWriter(tempFullEmailReport))
                {
                    writer.Write("<div style='font-family: Helvetica,Arial,Sans-Serif; color: #333; font-size: 12px;'></div>");

                    writer.Write("<h2 style='width:800px; background-color: #666666; border-radius: 5px 5px 0 0; color: #FFFFFF; font-size: 14px; line-height: 2.3; padding: 0 10px; font-style: normal; margin: 0;'>");
                    // When orderBy is set, the heading adds the sub-report suffix, the orderBy
                    // value and the site name; otherwise it shows only the report name.
                    if (tempReportParts.OriginalReportItems.Properties.orderBy != null)
                    {
                        writer.Write(HttpUtility.HtmlEncode(tempReportParts.OriginalReportItems.Properties.reportName) + " <small>" + GlobalStrings.SubReportSuffix + ' ' + HttpUtility.HtmlEncode(tempReportParts.OriginalReportItems.Properties.orderBy) + "</small>  -  " + HttpUtility.HtmlEncode(tempReportParts.OriginalReportItems.Properties.siteName));
                    }
                    else
                    {
                        writer.Write(HttpUtility.HtmlEncode(tempReportParts.OriginalReportItems.Properties.reportName));
                    }
                    writer.Write("</h2>");

                    writer.Write("<h3 style='width:800px; background-color: #999999; color: #FFFFFF; font-size: 13px; font-weight: normal; line-height: 1.5; margin: 0; padding: 0.25em 10px; font-style: normal;'>");
                    // The date range line uses GlobalStrings labels around dateBegin and dateEnd.
                    writer.Write(GlobalStrings.DateRange + ": " + tempReportParts.OriginalReportItems.Properties.dateBegin + " " + GlobalStrings.To + " " + tempReportParts.OriginalReportItems.Properties.dateEnd);
                    writer.Write("</h3>");

                    //Hard coded widths inside the table have been done to cover some clients that go off screen. its a shame we can't specify percents.
                    writer.Write("<div style='border-color: #AAAAAA; border-style: solid; border-width: 0 1px 1px; margin: 0 0 20px; width:820px'>");

                    // Without a chart path no image block is written, but the table still is.
                    if (!tempReportParts.ImageString.IsNullOrEmpty())
                    {
                        writer.Write("<div style='max-width:800px; margin-left:auto; margin-right:auto'>");
                        // Only the file name serves as the content ID, matching ChartCidReference
                        // below.
                        writer.Write("<img src='cid:" + Path.GetFileName(tempReportParts.ImageString) + "'>");
                        writer.Write("</div>");
                    }

                    writer.Write("<div style='width:820px; margin-left:auto; margin-right:auto'>");
                    writer.Write(tempReportParts.TableHtmlString);
                    writer.Write("</div>");

                    writer.Write("</div>");
                    writer.Write("<br>");
                }
                // Added for every part, even one without a chart, so CompletedEmailReports lines
                // up one-to-one with ReportParts.
                tempParsedReports.CompletedEmailReports.Add(
                    new GeneratedEmailReport.CompletedEmailReport
                    {
                        ChartCidReference = Path.GetFileName(tempReportParts.ImageString),
                        ChartFilePath = tempReportParts.ImageString,
                        ChartRenderedHtml = tempFullEmailReport.ToString()
                    }
                );
            }

            // The cid name is the file-name part of the temp path.
            if (!reportsToEmail.TempPdfFileString.IsNullOrEmpty())
            {
                tempParsedReports.TempPdfFileCidRef = Path.GetFileName(reportsToEmail.TempPdfFileString);
                tempParsedReports.TempPdfFilePath = reportsToEmail.TempPdfFileString;
            }

            if (!reportsToEmail.TempCsvFileString.IsNullOrEmpty())
            {
                tempParsedReports.TempCsvFileCidRef = Path.GetFileName(reportsToEmail.TempCsvFileString);
                tempParsedReports.TempCsvFilePath = reportsToEmail.TempCsvFileString;
            }

            return tempParsedReports;
        }

        /// <summary>
        /// Orders the titles so Total always labels the last footer row; any count other than 1 to
        /// 3 gives an empty array.
        /// </summary>
        private static string[] GetFooterColumnTitles(int footerRowCount)
        {
            switch (footerRowCount)
            {
                case 1:
                    return new[] { GlobalStrings.Total };
                case 2:
                    return new[] { GlobalStrings.OtherItems_NoCount, GlobalStrings.Total };
                case 3:
                    return new[] { GlobalStrings.UnknownMasked, GlobalStrings.OtherItems_NoCount, GlobalStrings.Total };
                default:
                    return new string[]{};
            }
        }


    }

}
