/*
 * Renders the "logged in as" sidebar box. The user name appears with an icon and tooltip chosen by
 * security level. On pages under /client/ with a site selected it also shows the site name and ID,
 * and it always ends with a logout link. A 1×1 iframe loading frmKeepAlive.aspx is embedded in the
 * box. Unlike the other sidebar controls, Render has no try/catch, so an exception from
 * Authentication or the resource lookups propagates out of rendering.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Text;
using System.IO;
using System.Globalization;
using ComponentArt.Web.UI;
using ComponentArt.Web;
using RalveLia.Config;
using SSWeb.Admin;
using EvbeDex.Web;
using RalveLia.Config.V3;
using EvbeDex.Licensing;
using SSWeb.HelperClasses;
using SSWeb.HelperClasses.Licensing;
using RalveLia;

namespace SSWeb.Skins._controls
{
	public class SidebarLoggedInAs : System.Web.UI.WebControls.WebControl
	{
		public SidebarLoggedInAs()
		{
		}

		protected string PageString(string ID)
		{
			return SidebarCommon.GlobalString("Skins._controls.LoggedInAs_" + ID);
		}

		protected override void Render(HtmlTextWriter writer)
		{
			StringBuilder sb = new StringBuilder();
			CustomPage P = SidebarCommon.GetParentPage(this);
			Authentication auth = Authentication.AuthenticatedUser;

			sb.Append(SidebarCommon.GetPreText(PageString("LoggedInAs")));
			
			// The iframe is 1×1 pixel with no border or scrolling, so it loads frmKeepAlive.aspx
			// from the application root without taking visible space.
			sb.AppendFormat("<IFRAME src=\"{0}frmKeepAlive.aspx\" frameborder=\"0\" height=\"1\" width=\"1\" scrolling=\"no\"></IFRAME>", WebPath.VirtualAppPath);

			sb.Append("<table class=lbitem cellpadding=2 cellspacing=0 width=100%>");

			// Determine Security Level for account
			string imageTitle = "";
			// For security levels other than SystemAdmin and DomainAdmin imageTitle stays empty,
			// giving the icon an empty alt text.
			if (auth.SecurityLevel == AuthenticationSecurityLevel.SystemAdmin)
				imageTitle = PageString("SystemAdmin");
			else if (auth.SecurityLevel == AuthenticationSecurityLevel.DomainAdmin)
				imageTitle = PageString("DomainAdmin");

			// Image
			string imgSrc = Global.SelectedSkinVPath + "Images/Misc/User.gif";
			// Admin.gif is used when a system admin is logged in or the user is a domain admin,
			// User.gif for everyone else.
			if (Authentication.SystemAdminLoggedIn ||
				auth.SecurityLevel == AuthenticationSecurityLevel.DomainAdmin)
				imgSrc = Global.SelectedSkinVPath + "Images/Misc/Admin.gif";

			// First, site name                         
			string loggedInSiteName = Authentication.ActiveAccount.SiteName.ToLower();
			// This loop inserts at most one space per run of characters in long site names so the
			// narrow column can wrap. charNum restarts at each whitespace character, and that
			// character counts as the first of the new run. When a run reaches 22 characters and
			// the whole name is over 24, a space goes before the next character. E.g. a
			// 30-character name without spaces becomes 22 characters, a space, then the last 8.
			StringBuilder sb2 = new StringBuilder();
			int charNum = 0;
			foreach (char c in loggedInSiteName)
			{
				// A break allows you to add a space if needed to fit the width because we are in a
				//  small column
				if (Char.IsWhiteSpace(c))
                    charNum = 0;
                if (charNum == 22 && loggedInSiteName.Length > 24) // Long titles get a space so they wrap instead of breaking the layout.
						sb2.Append(" ");
				sb2.Append(c);
				charNum++;
			}
			// Encoding happens after the spaces are inserted, so the added spaces survive into the
			// output.
			loggedInSiteName = HttpUtility.HtmlEncode(sb2.ToString());
			string loggedInUserName = HttpUtility.HtmlEncode(auth.Username);
			// A system admin is shown the SystemAdminName resource instead of the account's own
			// user name.
			if (auth.SecurityLevel == AuthenticationSecurityLevel.SystemAdmin) loggedInUserName = PageString("SystemAdminName");

			// Placeholder order differs from argument use: {0} is the user name, {1} the icon path
			// and {2} the tooltip.
			sb.AppendFormat("<tr><td class=lbitem colspan=2><img src=\"{1}\" alt=\"{2}\" align=absmiddle> <b>{0}</b></td></tr>", loggedInUserName, imgSrc, imageTitle);
			// If they are in the client folder (ie: not a global/administration page), show the site items.
			if (Authentication.ActiveAccount.SiteID != 0 && (HttpContext.Current.Request.Path.ToLower(System.Globalization.CultureInfo.InvariantCulture).IndexOf("/client/") != -1))
			{
				// Site rows appear only when the active account has a non-zero SiteID and the
				// request path contains "/client/", compared case-insensitively.
				sb.AppendFormat("<tr><td class=lbitem colspan=2>{0}</td></tr>", loggedInSiteName);
				// {1} is the localized label and {0} the numeric site ID, so the label comes first
				// in the cell.
				sb.AppendFormat("<tr><td class=lbitem colspan=2>{1} {0}</td></tr>", Authentication.ActiveAccount.SiteID, PageString("SiteID"));
			}
			sb.AppendFormat("<tr><td class=lbitem></td><td class=lbitem align=right><a href=\"{0}Logout.aspx\">{1}</a></td></tr>", WebPath.VirtualAppPath, PageString("Logout"));
			sb.Append("</table>");

			sb.Append(SidebarCommon.GetPostText());

			writer.Write(sb.ToString());
		}


	}

}
