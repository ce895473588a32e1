using System.Web;
using System.Web.UI;

using EvbeDex.Web.Controls;

namespace EvbeDex.Web.HttpHandlers
{
    /// <summary>
    /// Serves the common scripts (Scripts/Common/) that every page needs, followed by the
    /// scripts listed in "f".
    /// </summary>
    public class CommonJSHandler : JavascriptHandler
    {
        public new const string HandlerPath = "CommonJs.axd";

        /// <summary>
        /// Address of the common scripts plus the listed ones; an empty list asks for the common
        /// scripts only.
        /// </summary>
        public static string GetCommonJSLink(Page page, string files)
        {
            return WebPath.VirtualAppPath + HandlerPath + "?f=" + HttpUtility.UrlEncode(files ?? string.Empty) + "&v=" + ProductNameAndVersion.ProductVersion;
        }

        protected override string GetFileList(HttpRequest request)
        {
            return "Common/;" + base.GetFileList(request);
        }
    }
}
