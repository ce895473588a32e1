using System.ComponentModel;
using System.Web.UI;

namespace EvbeDex.Web.Controls
{
    /// <summary>
    /// Writes the shortcut icon link for the page, taken from the current skin.
    /// </summary>
    [ToolboxData("<{0}:FavIconControl runat=server />")]
    public class FavIconControl : Control
    {
        /// <summary>
        /// Icon file under the skin's Images folder.
        /// </summary>
        [Category("Appearance"), DefaultValue("favicon.ico")]
        public string IconFile
        {
            get { return (string)ViewState["IconFile"] ?? "favicon.ico"; }
            set { ViewState["IconFile"] = value; }
        }

        protected override void Render(HtmlTextWriter writer)
        {
            string theme = Page != null && !string.IsNullOrEmpty(Page.Theme) ? Page.Theme : "Default";
            writer.AddAttribute("rel", "shortcut icon");
            writer.AddAttribute(HtmlTextWriterAttribute.Href, WebPath.VirtualSkinPath + theme + "/Images/" + IconFile);
            writer.RenderBeginTag(HtmlTextWriterTag.Link);
            writer.RenderEndTag();
        }
    }
}
