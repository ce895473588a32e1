/*
 * Static helpers shared by the sidebar controls: a walk up the control tree to the enclosing
 * CustomPage, a global resource string lookup, and HTML fragments that frame a titled sidebar box.
 * GetPreText or GetPreTextHilite opens two nested tables and a cell, and GetPostText closes those
 * same tags, so each opener must be followed by the box body and then one call to GetPostText.
 */
using System.Web.UI;

namespace SSWeb.Skins._controls
{
	public class SidebarCommon
	{
		/// <summary>
		/// The private constructor stops instances from being created, since every member is
		/// static.
		/// </summary>
		private SidebarCommon()
		{
		}

		public static SSWeb.HelperClasses.CustomPage GetParentPage(Control c)
		{
			SSWeb.HelperClasses.CustomPage retVal = null;
			// Only parents are tested, so if c is itself a CustomPage on entry the loop never runs
			// and null is returned; null is also returned when no ancestor is a CustomPage.
			while (!(c is SSWeb.HelperClasses.CustomPage) && c != null)
			{
				c = c.Parent;
				if (c is SSWeb.HelperClasses.CustomPage) retVal = (SSWeb.HelperClasses.CustomPage)c;
			}
			return retVal;
		}

		public static string GlobalString(string ID)
		{
			return EvbeDex.Common.ResourceManager.GetGlobalResourceString(ID);
		}
		
		public static string GetPreText(string Title)
		{
			// Title goes into the header cell as given, without HTML encoding.
			return string.Format("<table cellpadding=0 cellspacing=0 class=lbgroup>" +
								 "<tr><th class=lbgroupl>&nbsp;</th>" +
								 "<th class=lbgroup>{0}</th>" +
								 "<th class=lbgroupr>&nbsp;</th>" +
								 "</tr>" +
								 "<tr><td class=lbgroup colspan=3>" +
								 "<table class=lbitem cellpadding=2 cellspacing=0 width=100%>" +
								 "<tr><td class=lbitem>", Title);
		}

		public static string GetPreTextHilite(string Title)
		{
			return string.Format("<table cellpadding=0 cellspacing=0 class=lbgrouphilite>" +
								 "<tr><th class=lbgroupl>&nbsp;</th>" +
								 "<th class=lbgroup>{0}</th>" +
								 "<th class=lbgroupr>&nbsp;</th>" +
								 "</tr>" +
								 "<tr><td class=lbgrouphilite colspan=3>" +
								 "<table class=lbitemhilite cellpadding=2 cellspacing=0 width=100%>" +
								 "<tr><td class=lbitemhilite>", Title);
		}
		
		public static string GetPostText()
		{
			return "</td></tr></table></td></tr></table>";
		}
	}
}
