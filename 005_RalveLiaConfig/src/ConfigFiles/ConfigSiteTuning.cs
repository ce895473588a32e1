using System;

namespace RalveLia.Config.ConfigFiles {
	/// <summary>
	/// A site's site tuning (page scan) settings and the status of its last scan; it travels to
	/// and from the service with the site list.
	/// </summary>
	[Serializable]
	public class ConfigSiteTuning {
		public int siteId=-1;
		public bool? enabled=false;
		/// <summary>
		/// Days between scans.
		/// </summary>
		public int scanFrequency=7;
		public int maxPages=1000;
		public int maxPagesPerMinute=60;
		public int maxQueryPages=100;
		/// <summary>
		/// Start URL; "null" means the site's domain URL.
		/// </summary>
		public string url="null";
		public string status="";
		public long pages=-1;
		public long externalPages=-1;

		public static ConfigSiteTuning GetConfigDefaults {
			get { return new ConfigSiteTuning(); }
		}
	}
}
