using System;
using System.Text;

namespace EvbeDex.Common.Utilities.Text
{
	public static class TextHelper
	{
		/// <summary>
		/// Cuts the text to at most maxLength characters.
		/// </summary>
		public static string SizeDownString(string text, int maxLength)
		{
			if (text == null || text.Length <= maxLength)
				return text;
			return text.Substring(0, maxLength);
		}

		/// <summary>
		/// Cuts the text to at most maxLength characters, ending a cut text with "...".
		/// </summary>
		public static string SizeDownStringElipses(string text, int maxLength)
		{
			if (text == null || text.Length <= maxLength)
				return text;
			if (maxLength <= 3)
				return text.Substring(0, maxLength);
			return text.Substring(0, maxLength - 3) + "...";
		}

		/// <summary>
		/// Drops the characters that could break out of markup or script (&lt; &gt; " ' and control
		/// characters) from a URL or path typed by a user, and trims it.
		/// </summary>
		public static string CleanUrl(string url)
		{
			if (url == null)
				return "";
			StringBuilder sb = new StringBuilder(url.Length);
			foreach (char c in url)
				if (c != '<' && c != '>' && c != '"' && c != '\'' && !char.IsControl(c))
					sb.Append(c);
			return sb.ToString().Trim();
		}

		/// <summary>
		/// Inserts &lt;wbr&gt; into runs of text without spaces longer than maxRun characters, so that
		/// the browser may break them. Tags and character entities are left whole.
		/// </summary>
		public static string InsertWBRsIntoHtml(string html, int maxRun)
		{
			if (string.IsNullOrEmpty(html) || maxRun <= 0)
				return html;
			StringBuilder sb = new StringBuilder(html.Length + html.Length / maxRun * 5);
			bool inTag = false, inEntity = false;
			int run = 0;
			foreach (char c in html)
			{
				if (inTag)
				{
					inTag = c != '>';
				}
				else if (c == '<')
				{
					inTag = true;
				}
				else if (char.IsWhiteSpace(c))
				{
					run = 0;
				}
				else
				{
					if (run >= maxRun && !inEntity)
					{
						sb.Append("<wbr>");
						run = 0;
					}
					if (c == '&') inEntity = true;
					else if (c == ';') inEntity = false;
					run++;
				}
				sb.Append(c);
			}
			return sb.ToString();
		}

		/// <summary>
		/// Escapes text for use inside a quoted JavaScript string.
		/// </summary>
		public static string EscapeString(string text)
		{
			if (text == null)
				return "";
			return text.Replace("\\", "\\\\").Replace("'", "\\'").Replace("\"", "\\\"").Replace("\r", "\\r").Replace("\n", "\\n");
		}
	}
}
