/*
 * A serializable site ID and status text, the text empty by default.
 */
using System;

namespace RalveLia.Config.Remoting.POCO {
	[Serializable]
	public class SiteStatusInfo {
		public int SiteID;
		public string Status="";
	}
}
