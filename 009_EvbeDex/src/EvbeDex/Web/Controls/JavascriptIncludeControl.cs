using System.ComponentModel;
using System.Web.UI;

using EvbeDex.Web.HttpHandlers;

namespace EvbeDex.Web.Controls
{
    /// <summary>
    /// Writes script tags for a semicolon-separated list of scripts. Entries ending in ".js" are
    /// included as they are (application-relative "~/" paths resolved); other entries, such as
    /// "Notify/", are common script folders or files served by the common script handler.
    /// </summary>
    [ToolboxData("<{0}:JavascriptIncludeControl runat=server Files=\"\" />")]
    public class JavascriptIncludeControl : Control
    {
        [Category("Behavior"), DefaultValue("")]
        public string Files
        {
            get { return (string)ViewState["Files"] ?? string.Empty; }
            set { ViewState["Files"] = value; }
        }

        protected override void Render(HtmlTextWriter writer)
        {
            string common = string.Empty;
            foreach (string entry in Files.Split(';'))
            {
                string file = entry.Trim();
                if (file.Length == 0)
                    continue;
                if (file.EndsWith(".js", System.StringComparison.OrdinalIgnoreCase))
                    WriteScript(writer, ResolveUrl(file));
                else
                    common += file + ";";
            }
            if (common.Length > 0)
                WriteScript(writer, JavascriptHandler.GetScriptLink(common));
        }

        private static void WriteScript(HtmlTextWriter writer, string src)
        {
            writer.AddAttribute(HtmlTextWriterAttribute.Type, "text/javascript");
            writer.AddAttribute(HtmlTextWriterAttribute.Src, src);
            writer.RenderBeginTag(HtmlTextWriterTag.Script);
            writer.RenderEndTag();
            writer.WriteLine();
        }
    }
}
