using System;

namespace RalveLia.Config.SEO {
	[Serializable]
	public class SeoKeyword {
		public int id;
		public string searchPhrase="";
		public bool enabled=true;
		public bool enabledForCollection;
		/// <summary>
		/// Searches made for the phrase, as far as known.
		/// </summary>
		public long volume;
	}
}
