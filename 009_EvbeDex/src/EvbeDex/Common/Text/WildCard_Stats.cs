using System.Text.RegularExpressions;

namespace EvbeDex.Common.Text
{
	/// <summary>
	/// A wildcard pattern for stats filters: '*' stands for any run of characters, '?' for one
	/// character. The whole text must match; case is ignored.
	/// </summary>
	public class WildCard_Stats
	{
		private readonly Regex regex;

		public WildCard_Stats(string pattern)
		{
			regex = new Regex("^" + Regex.Escape(pattern).Replace(@"\*", ".*").Replace(@"\?", ".") + "$",
				RegexOptions.IgnoreCase | RegexOptions.Singleline | RegexOptions.CultureInvariant);
		}

		public bool Match_Stats(ref string text)
		{
			return text != null && regex.IsMatch(text);
		}
	}
}
