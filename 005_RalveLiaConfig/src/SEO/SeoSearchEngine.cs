/*
 * A search engine by id and name, enabled by default.
 */
using System;

namespace RalveLia.Config.SEO {
	[Serializable]
	public class SeoSearchEngine {
		public int id;
		public string name="";
		public bool enabledByDefault=true;
	}
}
