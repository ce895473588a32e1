using System.Web.UI;
using System.Web.UI.WebControls;

namespace EvbeDex.Web.Controls
{
    /// <summary>
    /// Container of the shell's section navigator. Its Type ("Admin" or "User") becomes a CSS
    /// class so the matching sections show; child controls whose ID starts with "Seo" are hidden
    /// when ShowSeo is off, and the child "GlobalMenuItem" when ShowGlobalMenuItem is off.
    /// </summary>
    [ParseChildren(false), PersistChildren(true)]
    [ToolboxData("<{0}:HeaderNavigatorSidebar runat=server></{0}:HeaderNavigatorSidebar>")]
    public class HeaderNavigatorSidebar : WebControl
    {
        public HeaderNavigatorSidebar() : base(HtmlTextWriterTag.Div)
        {
        }

        public string Type
        {
            get { return (string)ViewState["Type"] ?? string.Empty; }
            set { ViewState["Type"] = value; }
        }

        public bool ShowSeo
        {
            get { return ViewState["ShowSeo"] == null || (bool)ViewState["ShowSeo"]; }
            set { ViewState["ShowSeo"] = value; }
        }

        public bool ShowGlobalMenuItem
        {
            get { return ViewState["ShowGlobalMenuItem"] == null || (bool)ViewState["ShowGlobalMenuItem"]; }
            set { ViewState["ShowGlobalMenuItem"] = value; }
        }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            writer.AddAttribute(HtmlTextWriterAttribute.Class, ("HeaderNavigatorSidebar " + Type + " " + CssClass).Trim());
            base.AddAttributesToRender(writer);
        }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            foreach (Control child in Controls)
            {
                string id = child.ID ?? string.Empty;
                if (!ShowSeo && id.StartsWith("Seo", System.StringComparison.OrdinalIgnoreCase))
                    continue;
                if (!ShowGlobalMenuItem && id == "GlobalMenuItem")
                    continue;
                child.RenderControl(writer);
            }
        }
    }
}
