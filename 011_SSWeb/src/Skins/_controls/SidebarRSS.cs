using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Text;
using EvbeDex.Web;
using EvbeDex.Common.RSS;

namespace SSWeb.Skins._controls
{
	/// <summary>
	/// Summary description for SidebarRss
	/// </summary>
	public class SidebarRss : System.Web.UI.WebControls.WebControl
	{
		protected string PageString(string ID)
		{
			return SidebarCommon.GlobalString("Skins._controls.RSS_" + ID);
		}

		protected override void Render(HtmlTextWriter output)
		{
			StringBuilder sb = new StringBuilder();
			try
			{
                RSSItem latestItem = null;
                RSSItem latestItemMatchingThisVersion = null;
                GetItemsToDisplay(ref latestItem, ref latestItemMatchingThisVersion);

				if (this.Visible && RalveLia.Config.AppConfigFile.Settings.SidebarUpdateAlertsEnabled &&
					(latestItem != null || latestItemMatchingThisVersion != null))
				{
                    bool shouldRenderLatest = (latestItemMatchingThisVersion == null || latestItem != null && latestItem.Title != latestItemMatchingThisVersion.Title);
                    bool shouldRenderThisVersion = (latestItemMatchingThisVersion != null);

					sb.Append(SidebarCommon.GetPreText(PageString("RssUpdateHeader")));
                    if (shouldRenderThisVersion)
                    {
                        sb.Append("<table class=lbitem cellpadding=2 cellspacing=0 width=100%>");
                        sb.AppendFormat("<tr><td class=lbitem><b>{0}</b></td></tr>", latestItemMatchingThisVersion.PubDate.ToString("MMM dd, yyyy"));
                        sb.AppendFormat("<tr><td class=lbitem>{0}</td></tr>", latestItemMatchingThisVersion.Description);
                        sb.AppendFormat("<tr><td class=lbitem align=right><a href=\"{0}\" target=\"_blank\">{1}</a></td></tr>", latestItemMatchingThisVersion.Link, PageString("MoreInformation"));
                        sb.Append("</table>");
                    }
					if (shouldRenderThisVersion && shouldRenderLatest)
						sb.Append("<br>");
					if (shouldRenderLatest)
					{
						sb.Append("<table class=lbitem cellpadding=2 cellspacing=0 width=100%>");
						sb.AppendFormat("<tr><td class=lbitem><b>{0}</b></td></tr>", latestItem.PubDate.ToString("MMM dd, yyyy"));
						sb.AppendFormat("<tr><td class=lbitem>{0}</td></tr>", latestItem.Description);
						sb.AppendFormat("<tr><td class=lbitem align=right><a href=\"{0}\" target=\"_blank\">{1}</a></td></tr>", latestItem.Link, PageString("MoreInformation"));
						sb.Append("</table>");
					}
					sb.Append(SidebarCommon.GetPostText());
				}
			}
			catch
			{
				// Don't tell the user about the error
			}

			output.Write(sb.ToString());
		}

        /// <summary>
        /// Takes the RSS list and picks out items to display to the user.
        /// They could be null if we don't want them to see anything.
        /// </summary>
        /// <param name="latestItem">The latest item in the entire feed.</param>
        /// <param name="latestItemMatchingThisVersion">The latest item in the feed that is aimed at them. (In other words has the same major revision number as the current app version.)</param>
        private void GetItemsToDisplay(ref RSSItem latestItem, ref RSSItem latestItemMatchingThisVersion)
        {
            Version ourVersion = new Version(SSWeb.HelperClasses.CustomPage.ApplicationFullVersion);
            int ourMajorVersion = ourVersion.Major;

            //Have to do all this in reverse since the RSSItems are coming in backwards for now...
            RSSItem[] items = Global.RssItems;

            Version currentLatest = null;
            Version currentLatestMine = null;

            for (int i = items.Length - 1; i >= 0; i--)
            {
                Version currentItemVersion = new Version(items[i].Title); //Title is the version number for these items.

                //If our version is greater, there's no need for us to do anything with this item. (we'll never go back and update something)
                if (currentItemVersion < ourVersion)
                {
                    continue;
                }

                //Globals item, matches for all cases.
                //Are we looking at the very latest up to now? (would come in at the end of the RSS list)
                if (currentLatest == null || currentLatest < currentItemVersion)
                {
                    latestItem = items[i];
                    currentLatest = currentItemVersion;
                }

                //Chapter specific item, only matches for it's own version numbers.
                if (currentItemVersion.Major == ourMajorVersion)
                {
                    //Are we looking at the very latest up to now? (would come in at the end of the RSS list)
                    if (currentLatestMine == null || currentLatestMine < currentItemVersion)
                    {
                        latestItemMatchingThisVersion = items[i];
                        currentLatestMine = currentItemVersion;
                    }
                }
            }
        }
	}
}
