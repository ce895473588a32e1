using System.IO;
using System.Web;
using System.Web.SessionState;
using SSWeb.HelperClasses;

namespace SSWeb
{
    /// <summary>
    /// Serves the report charts drawn into the temporary folder (App_Data/Temp) to a signed-in user:
    /// TempResourceHandler.ashx?file=name.png
    /// </summary>
    public class TempResourceHandler : IHttpHandler, IRequiresSessionState
    {
        public bool IsReusable
        {
            get { return true; }
        }

        public void ProcessRequest(HttpContext context)
        {
            // Only the file name is taken, so nothing outside the folder is served.
            string path = Path.Combine(Constants.PhysicalChartImagesPathNS, Path.GetFileName(context.Request.QueryString["file"] ?? ""));
            if (!Authentication.ActiveAccount.Authenticated || !File.Exists(path))
            {
                context.Response.StatusCode = 404;
                return;
            }
            context.Response.ContentType = MimeMapping.GetMimeMapping(path);
            context.Response.BinaryWrite(File.ReadAllBytes(path));
        }
    }
}
