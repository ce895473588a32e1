using System;

namespace RalveLia.Config.Events {
	/// <summary>
	/// A folder that alerts (event hooks) are filed in, by name.
	/// </summary>
	[Serializable]
	public class EventGroupEntity : EventEntityBase {
		/// <summary>
		/// A resource key ("@DefaultEventGroup") for the default group.
		/// </summary>
		public string EventGroupName="";
		public bool IsDefaultGroup;

		public void Save(ConfigUser user, AccessLevelType level) {
			Owner=GetOwnerKey(user, level);
			EventGroupHandler.Store.Save(this);
		}
	}
}
