using System.Web.UI;

namespace EvbeDex.Web.Controls
{
    /// <summary>
    /// Wraps its inner content in a script element, so a page or user control can keep script
    /// in its markup and have it rendered (and refreshed in partial postbacks) with the control.
    /// </summary>
    [ParseChildren(false), PersistChildren(true)]
    [ToolboxData("<{0}:ScriptBlock runat=server></{0}:ScriptBlock>")]
    public class ScriptBlock : Control
    {
        protected override void Render(HtmlTextWriter writer)
        {
            writer.AddAttribute(HtmlTextWriterAttribute.Type, "text/javascript");
            writer.RenderBeginTag(HtmlTextWriterTag.Script);
            RenderChildren(writer);
            writer.RenderEndTag();
        }
    }
}
