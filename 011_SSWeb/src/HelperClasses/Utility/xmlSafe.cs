/*
 * Escapes &, < and > for XML text and reverses it. The & is replaced first when escaping and last
 * when unescaping, so "&amp;lt;" round-trips instead of collapsing to "<".
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

namespace SSWeb.HelperClasses.Utility
{
	/// <summary>
	/// Summary description for xmlSafe.
	/// </summary>
	public class xmlSafe
	{
		private xmlSafe()
		{
		}

		public static string toXML(string tmpString)
		{
			return tmpString.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;");
		}

		public static string fromXML(string tmpString)
		{
			return tmpString.Replace("&lt;", "<").Replace("&gt;", ">").Replace("&amp;", "&");
		}
	}
}
