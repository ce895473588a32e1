using System;
using System.Collections.Generic;
using RalveLia.Config.SEO;

namespace RalveLia.Config {
	/// <summary>
	/// A site's SEO limits and its keywords, competitors and collections as the service keeps them.
	/// </summary>
	[Serializable]
	public class ConfigSeoSettings {
		public int siteId;
		public bool enabled;
		public int maxCampaigns;
		public int maxCompetitors;
		public int maxKeywords;
		public int maxRankingToRetrieve;
		public int[] disabledSearchEngineIds=new int[0];
		/// <summary>
		/// IDs of the search engines the site's rankings are retrieved from.
		/// </summary>
		public int[] EnabledSearchEngineIds=new int[0];
		public SeoKeyword[] keywords=new SeoKeyword[0];
		public SeoCompetitor[] competitors=new SeoCompetitor[0];
		public SeoCollection[] collections=new SeoCollection[0];

		public SeoKeyword[] EnabledKeywords {
			get { return Array.FindAll(keywords, delegate(SeoKeyword k) { return k.enabled; }); }
		}

		public SeoCompetitor[] EnabledCompetitors {
			get { return Array.FindAll(competitors, delegate(SeoCompetitor c) { return c.enabled; }); }
		}
	}
}
