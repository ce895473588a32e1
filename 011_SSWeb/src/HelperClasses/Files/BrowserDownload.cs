/*
 * Writes a stream to the current HTTP response as a file download with a suggested name. It clears
 * earlier output and headers and marks the body as an octet-stream attachment. Content-length is
 * added only for a positive size. The stream is then copied in 64 KB blocks.
 */
using System.IO;
using System.Web;
using RalveLia.Config.Utility.Logging;

namespace SSWeb.HelperClasses.Files {
    class BrowserDownload {
        readonly HttpContext _httpContext;

        public BrowserDownload(HttpContext context) {
            _httpContext = context;
        }

        void PrepareResponseObject(string suggestedFilename) {
            Log.SSWeb.Add($"EXPORT LOGS: BrowserDownload.PrepareResponseObject: SuggestedFilename = {suggestedFilename}");
            // With buffering off, each block goes to the client as it is written instead of being
            // held in memory.
            _httpContext.Response.BufferOutput = false;
            _httpContext.Response.Clear();
            _httpContext.Response.ClearContent();
            _httpContext.Response.ClearHeaders();
            _httpContext.Response.ContentType = "application/octet-stream";
            _httpContext.Response.AddHeader("content-disposition", $"attachment; filename=\"{suggestedFilename}\"");
            Log.SSWeb.Add("EXPORT LOGS: BrowserDownload.PrepareResponseObject completed");
        }

        public void DownloadFile(Stream fstream, string fname, long size = 0) {
            var data = new byte[64 * 1024];

            PrepareResponseObject(fname);
            if (size > 0) {
                _httpContext.Response.AppendHeader("content-length", size.ToString());
            }
            Log.SSWeb.Add("EXPORT LOGS: BrowserDownload.DownloadFile - starting");
            int i;
            while ((i = fstream.Read(data, 0, data.Length)) > 0) {
                _httpContext.Response.OutputStream.Write(data, 0, i);
            }
            Log.SSWeb.Add("EXPORT LOGS: BrowserDownload.DownloadFile - done streaming");
            // The caller's stream is closed here, so it cannot be used after the call.
            fstream.Flush();
            fstream.Close();
            _httpContext.Response.Flush();
            Log.SSWeb.Add("EXPORT LOGS: BrowserDownload.DownloadFile - flushed");
        }
    }
}
