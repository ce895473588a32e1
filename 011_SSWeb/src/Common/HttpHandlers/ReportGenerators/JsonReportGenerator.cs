/*
 * Serializes the whole report result to JSON and writes it to the HTTP response as plain text,
 * indented only in debug mode.
 */
using System.IO;
using System.Web;
using Newtonsoft.Json;
using SSWeb.Common.HttpHandlers.JsonObjects;
using EvbeDex.Common.Utilities;

namespace SSWeb.Common.HttpHandlers.ReportGenerators
{
    public class JsonReportGenerator : ReportGeneratorBase
    {
        public override void RenderReport(HttpContext context, ReportHandlerResult generatedReport)
        {
            context.Response.ContentType = "text/plain";
            
            // Disposing the writer also closes the response output stream.
            using (var writer = new StreamWriter(context.Response.OutputStream))
            {
                writer.Write(JsonConvert.SerializeObject(generatedReport, DebuggingHelper.IsDebugMode ? Formatting.Indented : Formatting.None));
            }
        }
    }
}
