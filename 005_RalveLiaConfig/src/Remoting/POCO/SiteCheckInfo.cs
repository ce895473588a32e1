using System;

namespace RalveLia.Config.Remoting.POCO {
	/// <summary>
	/// Whether a site's history file on the service exists and reads.
	/// </summary>
	[Serializable]
	public class SiteCheckInfo {
		public int SiteID;
		public bool IsOk;
	}
}
