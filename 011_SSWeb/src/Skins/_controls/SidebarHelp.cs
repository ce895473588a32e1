/*
 * Renders a sidebar box of help links from the bubble help file. It is rendered only when the
 * control is visible, the sidebar help setting is on and the file has at least one item. Each
 * item's url has its #HELP# token replaced by a help address, then becomes a link that opens in a
 * new window. Exceptions are swallowed, and whatever was built is still written.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Text;
using EvbeDex.Web;

namespace SSWeb.Skins._controls
{
	/// <summary>
	/// Summary description for SidebarHelp
	/// </summary>
	public class SidebarHelp : System.Web.UI.WebControls.WebControl
	{
        protected string PageString(string ID)
        {
            return SidebarCommon.GlobalString("Skins._controls.SidebarHelp_" + ID);
        }

        protected override void Render(HtmlTextWriter output)
		{
			StringBuilder sb = new StringBuilder();
			try
			{
				if (this.Visible &&
					RalveLia.Config.AppConfigFile.Settings.SidebarHelpEnabled &&
					Global.BubbleHelpFile.Items.Length != 0)
				{
					sb.Append(SidebarCommon.GetPreText(PageString("Title")));
					sb.Append("<table class=lbitem cellpadding=2 cellspacing=0 width=100%>");

					string itemURL;
					foreach (RalveLia.Config.V3.BubbleHelpItem item in Global.BubbleHelpFile.Items)
					{

						// On a CustomPage the token becomes HelpURLPageRoot plus "&page=",
						// otherwise HelpURLBase plus "?page="; e.g. an item url "#HELP#tickets"
						// outside a CustomPage becomes HelpURLBase + "?page=tickets".
						itemURL = item.url;
						// If this page is a custompage, then the helpURL gets extra information for the app
						if (this.Page != null && this.Page is HelperClasses.CustomPage)
							itemURL = itemURL.Replace("#HELP#", string.Format("{0}&page=", ((HelperClasses.CustomPage)this.Page).HelpURLPageRoot));
						else
							itemURL = itemURL.Replace("#HELP#", string.Format("{0}?page=", HelperClasses.CustomPage.HelpURLBase));

						// The URL and item name go into the markup without HTML encoding.
						sb.AppendFormat("<tr><td class=lbitem><a href=\"{0}\" target=\"_blank\">{1}</a></td></tr>", itemURL, item.name);
					}

					sb.Append("</table>");
					sb.Append(SidebarCommon.GetPostText());
				}
			}
			catch
			{
				// Don't tell the user about the error
			}
			output.Write(sb.ToString());
		}
	}
}
