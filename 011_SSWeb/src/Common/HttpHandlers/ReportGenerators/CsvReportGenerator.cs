/*
 * Turns a report result into CSV text and either streams it to the HTTP response as a download or
 * writes it to a uniquely named file under the application's App_Data/Temp folder. Both paths
 * build the text through RenderCsv, which walks each report item in turn and quotes every field
 * through Quote.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Web;
using EvbeDex.Web;
using SSWeb.Common.HttpHandlers.JsonObjects;

namespace SSWeb.Common.HttpHandlers.ReportGenerators
{
    /// <summary>
    /// Writes the report items as comma separated values: per item its name, the column labels, then the rows
    /// </summary>
    public class CsvReportGenerator : ReportGeneratorBase
    {
        public override void RenderReport(HttpContext context, ReportHandlerResult generatedReport)
        {
            // Clears anything already buffered so the download holds only the CSV; the attachment
            // header makes the browser save it as report.csv.
            context.Response.Clear();
            context.Response.ContentType = "text/csv";
            context.Response.AddHeader("Content-Disposition", "attachment; filename=report.csv");
            context.Response.Write(RenderCsv(generatedReport));
        }

        /// <summary>
        /// Saves the CSV to a temp file
        /// </summary>
        /// <returns>the path of the file, null on failure</returns>
        public static string RenderReportToTempCsvFile(ReportHandlerResult generatedReport)
        {
            try
            {
                var folder = Path.Combine(WebPath.PhysicalAppPath, "App_Data", "Temp");
                Directory.CreateDirectory(folder);
                // The "n" GUID format gives 32 hex digits with no dashes, so each call writes its
                // own file and concurrent exports do not overwrite each other.
                var tempPath = Path.Combine(folder, Guid.NewGuid().ToString("n") + ".csv");
                File.WriteAllText(tempPath, RenderCsv(generatedReport), Encoding.UTF8);
                return tempPath;
            }
            catch
            {
                // Any exception, from creating the folder to writing the text, reaches the caller
                // only as null.
                return null;
            }
        }

        public static string RenderCsv(ReportHandlerResult generatedReport)
        {
            var sb = new StringBuilder();
            foreach (var item in generatedReport.ReportItems)
            {
                // A blank line separates items; the first item gets none because the builder is
                // still empty at that point.
                if (sb.Length > 0)
                    sb.Append("\r\n");
                if (item.Properties != null && !string.IsNullOrEmpty(item.Properties.reportName))
                    sb.Append(Quote(item.Properties.reportName)).Append("\r\n");
                // Each column is paired with its original index before hidden ones are dropped, so
                // p.i still addresses the matching data point in every row; columns A (shown), B
                // (hidden), C (shown) keep indexes 0 and 2.
                var visible = item.Columns.Select((c, i) => new { c, i }).Where(p => p.c.showInTable).ToArray();
                sb.Append(string.Join(",", visible.Select(p => Quote(p.c.label)))).Append("\r\n");
                // A row with fewer data points than columns gets empty fields for the missing
                // ones, and a null FormattedValue falls back to RawValue.
                foreach (var row in item.Rows)
                    sb.Append(string.Join(",", visible.Select(p => Quote(p.i < row.DataPoints.Count ? row.DataPoints[p.i].FormattedValue ?? row.DataPoints[p.i].RawValue : "")))).Append("\r\n");
            }
            return sb.ToString();
        }

        private static string Quote(string value)
        {
            // Every field is wrapped in double quotes with inner quotes doubled, so say "x"
            // becomes "say ""x"""; null becomes an empty quoted field.
            return "\"" + (value ?? "").Replace("\"", "\"\"") + "\"";
        }
    }
}
