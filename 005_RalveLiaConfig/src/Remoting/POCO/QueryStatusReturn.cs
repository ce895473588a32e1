using System;

namespace RalveLia.Config.Remoting.POCO {
	/// <summary>
	/// A site's current action on the service ("" when idle) and its move progress.
	/// </summary>
	[Serializable]
	public class QueryStatusReturn {
		public int SiteID;
		public string Status="";
		public string MoveStatus="";
	}
}
