using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;

namespace EvbeDex.Web.HttpHandlers
{
    /// <summary>
    /// Serves the custom CSS that the application supplies through OnGetCustomCss, and holds the
    /// LESS-style variable handling that every served style sheet goes through: "@name: value;"
    /// definitions are taken out and each "@name" use replaced, with the values from
    /// OnGetLessVariables winning over the definitions.
    /// </summary>
    public class CssHandler : IHttpHandler
    {
        public const string HandlerPath = "CustomCss.axd";

        public class GetCustomCssEventArgs : EventArgs
        {
            public string CustomCss { get; set; }
        }

        public class GetLessVariablesEventArgs : EventArgs
        {
            /// <summary>
            /// Variable values by name, with or without the leading "@".
            /// </summary>
            public Dictionary<string, string> LessVariables { get; set; }
        }

        public static event EventHandler<GetCustomCssEventArgs> OnGetCustomCss;

        public static event EventHandler<GetLessVariablesEventArgs> OnGetLessVariables;

        private static readonly Regex Definition = new Regex(@"@([\w-]+)\s*:\s*([^;{}]*);", RegexOptions.Compiled);

        public static string ApplyLessVariables(string css)
        {
            Dictionary<string, string> values = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            css = Definition.Replace(css ?? string.Empty, m => { values[m.Groups[1].Value] = m.Groups[2].Value.Trim(); return string.Empty; });
            if (OnGetLessVariables != null)
            {
                GetLessVariablesEventArgs args = new GetLessVariablesEventArgs { LessVariables = new Dictionary<string, string>() };
                OnGetLessVariables(null, args);
                if (args.LessVariables != null)
                    foreach (KeyValuePair<string, string> kvp in args.LessVariables)
                        if (!string.IsNullOrEmpty(kvp.Key) && !string.IsNullOrEmpty(kvp.Value))
                            values[kvp.Key.TrimStart('@')] = kvp.Value;
            }
            if (values.Count == 0)
                return css;
            // Longer names first, so "@link-color-hover" is not taken for "@link-color"; a few
            // passes resolve values that refer to other variables.
            Regex use = new Regex("@(" + string.Join("|", values.Keys.OrderByDescending(k => k.Length).Select(Regex.Escape)) + ")(?![\\w-])", RegexOptions.IgnoreCase);
            for (int pass = 0; pass < 5 && use.IsMatch(css); pass++)
                css = use.Replace(css, m => values[m.Groups[1].Value]);
            return css;
        }

        /// <summary>
        /// Adds the custom CSS link once per page, as the last element of the head, so that it
        /// overrides the common style sheets registered before it.
        /// </summary>
        internal static void RegisterCustomCss(Page page)
        {
            if (OnGetCustomCss == null || page.Header == null || page.Items[typeof(CssHandler)] != null)
                return;
            page.Items[typeof(CssHandler)] = true;
            page.PreRenderComplete += (sender, e) =>
            {
                HtmlLink link = new HtmlLink { Href = WebPath.VirtualAppPath + HandlerPath + "?t=" + HttpUtility.UrlEncode(page.Theme ?? string.Empty) };
                link.Attributes["rel"] = "stylesheet";
                link.Attributes["type"] = "text/css";
                page.Header.Controls.Add(link);
            };
        }

        public void ProcessRequest(HttpContext context)
        {
            GetCustomCssEventArgs args = new GetCustomCssEventArgs { CustomCss = string.Empty };
            if (OnGetCustomCss != null)
                OnGetCustomCss(this, args);
            context.Response.ContentType = "text/css";
            context.Response.Cache.SetCacheability(HttpCacheability.NoCache);
            context.Response.Write(ApplyLessVariables(args.CustomCss));
        }

        public bool IsReusable
        {
            get { return true; }
        }
    }
}
