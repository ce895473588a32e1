using System;

namespace RalveLia.Config.SEO {
	[Serializable]
	public class SeoKeyword {
		public int id;
		public string searchPhrase="";
		public bool enabled=true;
		public bool enabledForCollection;
	}
}
