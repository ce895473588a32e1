using System;

namespace SSWeb.HelperClasses.Seo
{
	/// <summary>
	/// A related keyword suggested by the SEO retrieval, kept in the session while the user picks keywords
	/// </summary>
	[Serializable]
	public class SeoSuggestedKeywordSessionItem
	{
		// Properties, not fields: the evaluation grid reads its columns by property name.
		public int ID { get; set; }
		public string Keyword { get; set; } = "";
		/// <summary>
		/// The search engine's result count; -1 while it has not been retrieved
		/// </summary>
		public long SearchCount { get; set; } = -1;
		public bool IsKeyword { get; set; }

		public string IsKeywordText
		{
			get { return IsKeyword ? GlobalStrings.Yes : GlobalStrings.No; }
		}

		public string SearchCountText
		{
			get { return SearchCount < 0 ? "" : SearchCount.ToString("N0"); }
		}

		public string GetHashKey()
		{
			return GetHashKey(Keyword);
		}

		public static string GetHashKey(string searchPhrase)
		{
			return (searchPhrase ?? "").Trim().ToLowerInvariant();
		}
	}
}
