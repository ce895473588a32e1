/*
 * A competitor site by id, with name, URL and an enabled flag.
 */
using System;

namespace RalveLia.Config.SEO {
	[Serializable]
	public class SeoCompetitor {
		public int id;
		public string name="";
		public string url="";
		public bool enabled=true;
	}
}
