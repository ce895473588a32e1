/*
 * Renders a highlighted sidebar box, and only for a logged-in system admin. While the product is a
 * beta and the beta expiration has not passed, it shows a beta notice. Otherwise, when the license
 * is not activated or the current key is empty or equals the free key, it shows a free-version
 * notice with a link to the licensing page. All HTML is collected in a StringBuilder and written
 * at the end, and any exception is swallowed, so whatever was appended before the failure is still
 * written.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Text;
using EvbeDex.Web;
using SSWeb.HelperClasses;
using SSWeb.HelperClasses.Licensing;

namespace SSWeb.Skins._controls
{
	public class SidebarFreeVersion : System.Web.UI.WebControls.WebControl
	{
		protected string PageString(string ID)
		{
			// The resource key is the fixed prefix plus ID, e.g. "Header" looks up
			// "Skins._controls.SidebarFreeVersion_Header".
			return SidebarCommon.GlobalString("Skins._controls.SidebarFreeVersion_" + ID);
		}

		protected override void Render(HtmlTextWriter output)
		{
			StringBuilder sb = new StringBuilder();
			try
			{
				if (Authentication.SystemAdminLoggedIn)
				{
					// Check if beta mode
					if (Licensing.BetaVersion && DateTime.Now <= Licensing.BetaExpiration)
					{
						sb.Append(SidebarCommon.GetPreTextHilite(PageString("BetaHeader")));
						// This table is nested inside the lbitemhilite cell that GetPreTextHilite
						// has already opened.
						sb.Append("<table class=lbitemhilite cellpadding=2 cellspacing=0 width=100%>");
						sb.AppendFormat("<tr><td class=lbitemhilite id=freeversiontext2q9876 name=freeversiontext2q9876>{0}</td></tr>", PageString("BetaBodyText"));
						// The BetaBodyText2 resource is a format string whose {0} receives
						// BetaExpiration.
						sb.AppendFormat("<tr><td class=lbitemhilite id=freeversiontext2q9877 name=freeversiontext2q9877>{0}</td></tr>", string.Format(PageString("BetaBodyText2"), Licensing.BetaExpiration));
						sb.Append("</table>");
						sb.Append(SidebarCommon.GetPostText());
					}
					else if (!Licensing.IsLicenseActivated || Licensing.CurrentLicenseKey == "" || Licensing.CurrentLicenseKey == Licensing.FreeKey)
					{
						// This branch is reached only when the beta branch did not match, so an
						// unexpired beta takes priority over the free-version notice.
						sb.Append(SidebarCommon.GetPreTextHilite(PageString("Header")));
						sb.Append("<table class=lbitemhilite cellpadding=2 cellspacing=0 width=100%>");
						sb.AppendFormat("<tr><td class=lbitemhilite id=freeversiontext2q9876 name=freeversiontext2q9876>{0}</td></tr>", PageString("BodyText"));
						sb.AppendFormat("<tr><td class=lbitemhilite id=freeversiontext2q9877 name=freeversiontext2q9877>{0}</td></tr>", PageString("BodyText2"));
						sb.AppendFormat("<tr><td class=lbitemhilite align=right><a href=\"{0}\">{1}</a></td></tr>", WebPath.VirtualAppPath + "Admin/frmLicensing.aspx", PageString("MoreInformation"));
						sb.Append("</table>");
						sb.Append(SidebarCommon.GetPostText());
					}
				}
			}
			catch
			{
				// Don't tell the user about the error
			}
			
			// This runs after the catch as well, so it also writes a partly built box or an empty
			// string when something failed.
			output.Write(sb.ToString());
		}
		
	}
}
