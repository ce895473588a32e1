using System;

namespace SSWeb.HelperClasses.Seo
{
	/// <summary>
	/// A related keyword suggested by the SEO retrieval, kept in the session while the user picks keywords
	/// </summary>
	[Serializable]
	public class SeoSuggestedKeywordSessionItem
	{
		public int ID;
		public string Keyword = "";
		/// <summary>
		/// The search engine's result count; -1 while it has not been retrieved
		/// </summary>
		public long SearchCount = -1;
		public bool IsKeyword;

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
