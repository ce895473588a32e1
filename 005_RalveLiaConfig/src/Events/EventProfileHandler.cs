using System.Collections.Generic;
using RalveLia.Config.Events.Base;

namespace RalveLia.Config.Events {
	/// <summary>
	/// The notification profiles of each owner, kept in Events/EventProfiles.xml.
	/// </summary>
	public static class EventProfileHandler {
		internal static readonly EventEntityStore<EventProfileEntity> Store=new EventEntityStore<EventProfileEntity>("EventProfiles.xml");

		public static List<EventProfileEntity> GetAll(ConfigUser user, EventEntityBase.AccessLevelType level) {
			return Store.GetAll(EventEntityBase.GetOwnerKey(user, level));
		}

		/// <summary>
		/// The owner's profile with the guid, else null.
		/// </summary>
		public static EventProfileEntity Get(ConfigUser user, EventEntityBase.AccessLevelType level, string guid) {
			EventProfileEntity profile=Store.Get(guid);
			return profile!=null && profile.Owner==EventEntityBase.GetOwnerKey(user, level) ? profile : null;
		}

		/// <summary>
		/// The profile with the guid, whoever owns it (an alert names its profile by guid).
		/// </summary>
		public static EventProfileEntity GetByGuid(string guid) {
			return Store.Get(guid);
		}

		public static void Delete(ConfigUser user, EventEntityBase.AccessLevelType level, string guid) {
			Store.Delete(EventEntityBase.GetOwnerKey(user, level), guid);
		}

		/// <summary>
		/// Gives the owner the default profiles when it has no default profile.
		/// </summary>
		public static void CheckForDefault(ConfigUser user, EventEntityBase.AccessLevelType level) {
			if(GetAll(user, level).Exists(delegate(EventProfileEntity p) { return p.IsDefaultProfile; })) {
				return;
			}
			foreach(EventProfileEntity profile in LoadDefaultEventProfiles()) {
				profile.Save(user, level);
			}
		}

		/// <summary>
		/// New, unsaved default profiles: the popup profile.
		/// </summary>
		public static List<EventProfileEntity> LoadDefaultEventProfiles() {
			List<EventProfileEntity> list=new List<EventProfileEntity>();
			list.Add(new EventProfileEntity { ProfileName="@DefaultNotificationProfile", IsDefaultProfile=true, DoPopup=true });
			return list;
		}
	}
}
