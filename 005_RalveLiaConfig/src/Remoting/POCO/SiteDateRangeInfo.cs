using System;

namespace RalveLia.Config.Remoting.POCO {
	/// <summary>
	/// The first and last days a site has stats for; null when it has none.
	/// </summary>
	[Serializable]
	public class SiteDateRangeInfo {
		public DateTime? StartDate;
		public DateTime? EndDate;
	}
}
