/*
 * A server control that writes one script tag for the common JavaScript file, or its "Specific/"
 * variant named by SpecificJavascript; the designer shows nothing at design time.
 */
using System;
using System.ComponentModel;
using System.Web.UI;
using System.Web.UI.Design;
using System.Web.UI.WebControls;
using EvbeDex.Web.HttpHandlers;
using EvbeDex.Common;


namespace SSWeb.UserControls
{
    public class CommonScriptsDesigner : ControlDesigner
    {
        public override string GetDesignTimeHtml()
        {
            return "";
        }
    }

	[DefaultProperty("Text"), ToolboxData("<{0}:CommonScripts runat='server' />"), Designer(typeof(CommonScriptsDesigner))]
	public class CommonScripts : Label
	{
        public string SpecificJavascript { get; set; }

        protected override void OnInit(EventArgs e)
        {
            // View state is turned off because the control stores nothing across postbacks.
            EnableViewState = false;
            base.OnInit(e);
        }


		/// <summary>
		/// Render this control to the output parameter specified.
		/// </summary>
		/// <param name="output"> The HTML writer to write out to </param>
		protected override void Render(HtmlTextWriter output)
		{
            // SpecificJavascript "Reports" asks for "Specific/Reports", and an unset value asks
            // for ""; the Label's own text is never written.
            output.Write("<script type=\"text/javascript\" src=\"{0}\"></script>", CommonJSHandler.GetCommonJSLink(Page, SpecificJavascript.HasValue() ? "Specific/" + SpecificJavascript : ""));
		}
	}
}
