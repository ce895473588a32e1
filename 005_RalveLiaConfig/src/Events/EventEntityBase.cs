using System;
using System.Globalization;
using System.Xml.Serialization;

namespace RalveLia.Config.Events {
	/// <summary>
	/// An item of the alerts (reminder, notification profile, event group), kept for its owner: the
	/// system, a site or a user.
	/// </summary>
	[Serializable]
	public abstract class EventEntityBase {
		/// <summary>
		/// The level an item belongs to. The other names are the same three levels under the names
		/// the pages use.
		/// </summary>
		public enum AccessLevelType {
			UserLevel,
			SiteLevel,
			SystemLevel,
			User=UserLevel,
			Site=SiteLevel,
			System=SystemLevel,
			Admin=SystemLevel,
			ServerSite=SiteLevel,
			ServerSystem=SystemLevel
		}

		[XmlAttribute] public string GUID=Guid.NewGuid().ToString("N");
		/// <summary>
		/// The owner key, see GetOwnerKey.
		/// </summary>
		[XmlAttribute] public string Owner="";

		/// <summary>
		/// "system", "site:ID" or "user:SiteID:UserName". The system administrator (site 0, or no
		/// user as in background threads) owns the system's items.
		/// </summary>
		public static string GetOwnerKey(ConfigUser user, AccessLevelType level) {
			if(user==null || user.SiteID==0 || level==AccessLevelType.SystemLevel) {
				return "system";
			}
			if(level==AccessLevelType.SiteLevel) {
				return "site:" + user.SiteID.ToString(CultureInfo.InvariantCulture);
			}
			return "user:" + user.SiteID.ToString(CultureInfo.InvariantCulture) + ":" + user.UserName.ToLowerInvariant();
		}
	}
}
