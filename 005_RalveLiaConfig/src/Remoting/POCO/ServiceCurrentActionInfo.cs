using System;

namespace RalveLia.Config.Remoting.POCO {
	/// <summary>
	/// What the service is doing for a site: the action (a resource key suffix, "" when idle), the
	/// item it works on, and the site's errors, one per line.
	/// </summary>
	[Serializable]
	public class ServiceCurrentActionInfo {
		public int SiteID;
		public string CurrentAction="";
		public string CurrentActionData="";
		public string Errors="";
	}
}
