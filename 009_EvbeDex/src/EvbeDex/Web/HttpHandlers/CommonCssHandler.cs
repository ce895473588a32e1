using System;
using System.IO;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;

namespace EvbeDex.Web.HttpHandlers
{
    /// <summary>
    /// Serves the skin's common style sheets in one response. The "f" query value lists folders
    /// ("Common/", all their .css files) and files ("Telerik", "BrowserOverrides/ie6") under
    /// App_Themes/&lt;theme&gt;/CSS/; "t" names the theme and "g" the skin guid, which only
    /// changes the URL so browsers fetch again when the skin changes.
    /// </summary>
    public class CommonCssHandler : IHttpHandler
    {
        public const string HandlerPath = "CommonCss.axd";

        public class CssGuidEventArgs : EventArgs
        {
            public string CssGuid { get; set; }
        }

        public static event EventHandler<CssGuidEventArgs> OnGetSkinGuid;

        public static string GetCommonCssLink(Page page, string files)
        {
            CssGuidEventArgs args = new CssGuidEventArgs { CssGuid = string.Empty };
            if (OnGetSkinGuid != null)
                OnGetSkinGuid(null, args);
            string theme = page != null && !string.IsNullOrEmpty(page.Theme) ? page.Theme : "Default";
            return WebPath.VirtualAppPath + HandlerPath + "?f=" + HttpUtility.UrlEncode(files) + "&t=" + HttpUtility.UrlEncode(theme) +
                   "&g=" + HttpUtility.UrlEncode(args.CssGuid ?? string.Empty);
        }

        /// <summary>
        /// Links the listed common style sheets into the page head, once per list.
        /// </summary>
        public static void RegisterCommonCssFile(Control control, string files)
        {
            Page page = control as Page ?? control.Page;
            string key = typeof(CommonCssHandler).FullName + ":" + files;
            if (page.Items[key] != null)
                return;
            page.Items[key] = true;
            string href = GetCommonCssLink(page, files);
            if (page.Header != null)
            {
                HtmlLink link = new HtmlLink { Href = href };
                link.Attributes["rel"] = "stylesheet";
                link.Attributes["type"] = "text/css";
                page.Header.Controls.Add(link);
                CssHandler.RegisterCustomCss(page);
            }
            else
                page.ClientScript.RegisterClientScriptBlock(typeof(CommonCssHandler), key, "<link rel=\"stylesheet\" type=\"text/css\" href=\"" + HttpUtility.HtmlAttributeEncode(href) + "\" />", false);
        }

        /// <summary>
        /// Links a style sheet that only the given Internet Explorer version reads.
        /// </summary>
        public static void RegisterIEConditionalCssFile(Page page, string file, string ieVersion)
        {
            string key = typeof(CommonCssHandler).FullName + ":ie" + ieVersion + ":" + file;
            if (page.Header == null || page.Items[key] != null)
                return;
            page.Items[key] = true;
            page.Header.Controls.Add(new LiteralControl("<!--[if IE " + ieVersion + "]><link rel=\"stylesheet\" type=\"text/css\" href=\"" +
                                                        HttpUtility.HtmlAttributeEncode(GetCommonCssLink(page, file)) + "\" /><![endif]-->"));
        }

        public void ProcessRequest(HttpContext context)
        {
            string root = Path.Combine(WebPath.PhysicalSkinPath, HandlerFiles.CleanTheme(context.Request.QueryString["t"]), "CSS");
            string css = HandlerFiles.Read(root, context.Request.QueryString["f"], ".css");
            context.Response.ContentType = "text/css";
            context.Response.Cache.SetCacheability(HttpCacheability.Public);
            context.Response.Cache.SetMaxAge(TimeSpan.FromDays(1));
            context.Response.Write(CssHandler.ApplyLessVariables(css));
        }

        public bool IsReusable
        {
            get { return true; }
        }
    }
}
