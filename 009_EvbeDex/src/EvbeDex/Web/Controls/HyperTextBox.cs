using System.Web.UI;
using System.Web.UI.WebControls;

namespace EvbeDex.Web.Controls
{
    /// <summary>
    /// Text box styled like the other hyper controls.
    /// </summary>
    [ToolboxData("<{0}:HyperTextBox runat=server />")]
    public class HyperTextBox : TextBox
    {
        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            if (CssClass.Length == 0)
                CssClass = "HyperTextBox";
            base.AddAttributesToRender(writer);
        }
    }
}
