using System;

namespace RalveLia.Config.Remoting.POCO {
	/// <summary>
	/// A web site of the IIS on the service's machine: SiteName is its id, SiteDescription its name.
	/// </summary>
	[Serializable]
	public class IisSiteInfo {
		public string SiteName="";
		public string SiteDescription="";
		public string DefaultDocs="";
		public string LogPath="";
		public string HostHeaders="";
	}
}
