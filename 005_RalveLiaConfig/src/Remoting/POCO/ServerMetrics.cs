using System;

namespace RalveLia.Config.Remoting.POCO {
	/// <summary>
	/// The service's memory use (bytes), running queries and state.
	/// </summary>
	[Serializable]
	public class ServerMetrics {
		public float MemoryUsageLow;
		public float MemoryUsageHigh;
		public float MemoryUsageCurrent;
		public int MemoryHighSiteID;
		public string MemoryHighSiteName="";
		public int RunningQueries;
		/// <summary>
		/// False when the key passed does not match the service's connection key.
		/// </summary>
		public bool MrsAuthorizationCodeOk;
		public bool GatherPaused;
		public Version ServiceVersion;
	}
}
