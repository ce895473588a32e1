using System;
using System.Linq;

namespace SSWeb.HelperClasses.Seo
{
	/// <summary>
	/// A site found ranking for the site's keywords, kept in the session while the user picks competitors
	/// </summary>
	[Serializable]
	public class SeoSuggestedCompetitorSessionItem
	{
		// Properties, not fields: the evaluation grid reads its columns by property name.
		public int ID { get; set; }
		public string Domain { get; set; } = "";
		/// <summary>
		/// The positions (1 is the top) at which the site was found, one per keyword search
		/// </summary>
		public int[] Rankings { get; set; } = new int[0];
		public bool IsCompetitor { get; set; }

		public string IsCompetitorText
		{
			get { return IsCompetitor ? GlobalStrings.Yes : GlobalStrings.No; }
		}

		public string Name
		{
			get { return Domain; }
		}

		public string Url
		{
			get { return Domain.Contains("://") ? Domain : "http://" + Domain; }
		}

		/// <summary>
		/// Higher for more and better positions: each position p of the first 100 adds 101 - p
		/// </summary>
		public int Score
		{
			get { return Rankings.Where(p => p > 0 && p <= 100).Sum(p => 101 - p); }
		}

		public string GetHashKey()
		{
			return GetHaskKey(Domain);
		}

		public static string GetHaskKey(string domain)
		{
			return (domain ?? "").Trim().ToLowerInvariant();
		}
	}
}
