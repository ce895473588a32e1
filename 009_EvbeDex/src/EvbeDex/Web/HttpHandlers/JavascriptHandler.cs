using System;
using System.IO;
using System.Web;
using System.Web.UI;

using EvbeDex.Web.Controls;

namespace EvbeDex.Web.HttpHandlers
{
    /// <summary>
    /// Serves script files from the application's Scripts folder in one response. The "f" query
    /// value lists folders ("Notify/", all their .js files) and files ("Specific/BookMarkBubble");
    /// "v" carries the product version so a new version is fetched again.
    /// </summary>
    public class JavascriptHandler : IHttpHandler
    {
        public const string HandlerPath = "Javascript.axd";

        public static string GetScriptLink(string files)
        {
            return WebPath.VirtualAppPath + HandlerPath + "?f=" + HttpUtility.UrlEncode(files) + "&v=" + ProductNameAndVersion.ProductVersion;
        }

        /// <summary>
        /// Includes the listed scripts in the page, once per list.
        /// </summary>
        public static void RegisterCommonJSFile(Control control, string files)
        {
            Page page = control as Page ?? control.Page;
            page.ClientScript.RegisterClientScriptInclude(typeof(JavascriptHandler), files, GetScriptLink(files));
        }

        protected virtual string GetFileList(HttpRequest request)
        {
            return request.QueryString["f"];
        }

        public void ProcessRequest(HttpContext context)
        {
            string js = HandlerFiles.Read(Path.Combine(WebPath.PhysicalAppPath, "Scripts"), GetFileList(context.Request), ".js");
            context.Response.ContentType = "application/javascript";
            context.Response.Cache.SetCacheability(HttpCacheability.Public);
            context.Response.Cache.SetMaxAge(TimeSpan.FromDays(1));
            context.Response.Write(js);
        }

        public bool IsReusable
        {
            get { return true; }
        }
    }
}
