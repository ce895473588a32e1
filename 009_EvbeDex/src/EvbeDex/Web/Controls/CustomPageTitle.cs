/*
 * Renders a div holding an h1 with Text, or the page title when Text is empty, followed by an
 * optional SecondaryTitle span and then any child controls. Both strings are stored in view state
 * and written HTML-encoded.
 */
using System.ComponentModel;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace EvbeDex.Web.Controls
{
    /// <summary>
    /// The title bar of a page: the page title (or Text when set) and an optional secondary
    /// title beside it.
    /// </summary>
    [ToolboxData("<{0}:CustomPageTitle runat=server />")]
    public class CustomPageTitle : WebControl
    {
        public CustomPageTitle() : base(HtmlTextWriterTag.Div)
        {
        }

        [Category("Appearance"), DefaultValue("")]
        public string Text
        {
            get { return (string)ViewState["Text"] ?? string.Empty; }
            set { ViewState["Text"] = value; }
        }

        [Category("Appearance"), DefaultValue("")]
        public string SecondaryTitle
        {
            get { return (string)ViewState["SecondaryTitle"] ?? string.Empty; }
            set { ViewState["SecondaryTitle"] = value; }
        }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            // PageTitle is the class only when CssClass is empty.
            if (CssClass.Length == 0)
                writer.AddAttribute(HtmlTextWriterAttribute.Class, "PageTitle");
            base.AddAttributesToRender(writer);
        }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            // The page title is read only when the page has a server-side header; with no such
            // header and no Text, the heading is empty.
            string title = Text.Length > 0 ? Text : (Page != null && Page.Header != null ? Page.Title : string.Empty);
            writer.RenderBeginTag(HtmlTextWriterTag.H1);
            // Page.Title can be null, hence the fallback to an empty string.
            writer.WriteEncodedText(title ?? string.Empty);
            writer.RenderEndTag();
            if (SecondaryTitle.Length > 0)
            {
                writer.AddAttribute(HtmlTextWriterAttribute.Class, "SecondaryTitle");
                writer.RenderBeginTag(HtmlTextWriterTag.Span);
                writer.WriteEncodedText(SecondaryTitle);
                writer.RenderEndTag();
            }
            // Child controls render after the titles, inside the same div.
            base.RenderContents(writer);
        }
    }
}
