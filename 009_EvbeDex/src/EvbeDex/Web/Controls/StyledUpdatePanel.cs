using System.ComponentModel;
using System.Web.UI;

namespace EvbeDex.Web.Controls
{
    /// <summary>
    /// Update panel whose element carries a CSS class, so the panel can be styled like the rest
    /// of the shell.
    /// </summary>
    [ToolboxData("<{0}:StyledUpdatePanel runat=server></{0}:StyledUpdatePanel>")]
    public class StyledUpdatePanel : UpdatePanel
    {
        [Category("Appearance"), DefaultValue("")]
        public string CssClass
        {
            get { return (string)ViewState["CssClass"] ?? string.Empty; }
            set { ViewState["CssClass"] = value; }
        }

        protected override void Render(HtmlTextWriter writer)
        {
            // A partial update re-renders only the panel's content, so the class goes on the
            // panel element in full renders only and stays on it in the browser.
            ScriptManager manager = ScriptManager.GetCurrent(Page);
            if (manager == null || !manager.IsInAsyncPostBack)
                writer.AddAttribute(HtmlTextWriterAttribute.Class, CssClass.Length > 0 ? CssClass : "StyledUpdatePanel");
            base.Render(writer);
        }
    }
}
