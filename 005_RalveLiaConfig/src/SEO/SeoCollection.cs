using System;

namespace RalveLia.Config.SEO {
	/// <summary>
	/// A named group (campaign) of keywords and competitors of a site.
	/// </summary>
	[Serializable]
	public class SeoCollection {
		public string guid=Guid.NewGuid().ToString("N");
		public string name="";
		public int siteId;
		public int[] keywordIds=new int[0];
		public int[] competitorIds=new int[0];
		public SeoCollectionKeywordItem[] keywords=new SeoCollectionKeywordItem[0];
	}

	/// <summary>
	/// A keyword of a collection and whether it is switched on there.
	/// </summary>
	[Serializable]
	public class SeoCollectionKeywordItem {
		public int keywordId;
		public bool enabled=true;
	}
}
