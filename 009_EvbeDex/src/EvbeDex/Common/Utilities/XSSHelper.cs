using System;
using System.Web;

namespace EvbeDex.Common.Utilities
{
	/// <summary>
	/// Makes text safe to write into a page.
	/// </summary>
	public static class XSSHelper
	{
		/// <summary>
		/// Encodes text for HTML content; null gives "".
		/// </summary>
		public static string SanitizeForHtml(string text)
		{
			return text == null ? "" : HttpUtility.HtmlEncode(text);
		}

		/// <summary>
		/// Encodes text for use inside a quoted JavaScript string; null gives "".
		/// </summary>
		public static string SanitizeForScript(string text)
		{
			return text == null ? "" : HttpUtility.JavaScriptStringEncode(text);
		}

		/// <summary>
		/// Encodes a URL for an href attribute. A script URL (javascript:, vbscript:, data:) gives
		/// "#", so it cannot run when clicked.
		/// </summary>
		public static string SanitizeForAHref(string url)
		{
			if (url == null)
				return "";
			string scheme = new string(Array.FindAll(url.ToCharArray(), c => !char.IsWhiteSpace(c) && !char.IsControl(c)));
			if (scheme.StartsWithInvariant("javascript:") || scheme.StartsWithInvariant("vbscript:") || scheme.StartsWithInvariant("data:"))
				return "#";
			return HttpUtility.HtmlAttributeEncode(url).Replace("'", "&#39;");
		}
	}
}
