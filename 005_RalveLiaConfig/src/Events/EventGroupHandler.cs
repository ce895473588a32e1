using System;
using System.Collections.Generic;
using RalveLia.Config.Events.Base;

namespace RalveLia.Config.Events {
	/// <summary>
	/// The event groups of each owner, kept in Events/EventGroups.xml.
	/// </summary>
	public static class EventGroupHandler {
		internal static readonly EventEntityStore<EventGroupEntity> Store=new EventEntityStore<EventGroupEntity>("EventGroups.xml");

		public static List<EventGroupEntity> GetAll(ConfigUser user, EventEntityBase.AccessLevelType level) {
			return Store.GetAll(EventEntityBase.GetOwnerKey(user, level));
		}

		/// <summary>
		/// The owner's group with the name (without regard to case), else null.
		/// </summary>
		public static EventGroupEntity GetByFolderName(ConfigUser user, EventEntityBase.AccessLevelType level, string name) {
			return GetAll(user, level).Find(delegate(EventGroupEntity g) { return string.Equals(g.EventGroupName, name, StringComparison.OrdinalIgnoreCase); });
		}

		public static void Delete(ConfigUser user, EventEntityBase.AccessLevelType level, string guid) {
			Store.Delete(EventEntityBase.GetOwnerKey(user, level), guid);
		}

		/// <summary>
		/// Gives the owner the default groups when it has no default group.
		/// </summary>
		public static void CheckForDefault(ConfigUser user, EventEntityBase.AccessLevelType level) {
			if(GetAll(user, level).Exists(delegate(EventGroupEntity g) { return g.IsDefaultGroup; })) {
				return;
			}
			foreach(EventGroupEntity group in LoadDefaultEventGroups()) {
				group.Save(user, level);
			}
		}

		/// <summary>
		/// New, unsaved default groups: the default group.
		/// </summary>
		public static List<EventGroupEntity> LoadDefaultEventGroups() {
			List<EventGroupEntity> list=new List<EventGroupEntity>();
			list.Add(new EventGroupEntity { EventGroupName="@DefaultEventGroup", IsDefaultGroup=true });
			return list;
		}
	}
}
