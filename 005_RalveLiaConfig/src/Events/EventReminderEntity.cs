using System;

namespace RalveLia.Config.Events {
	/// <summary>
	/// A reminder shown in its owner's alerts popup until dismissed; snoozing hides it until
	/// SnoozeTimeUTC. Username holds the owner key.
	/// </summary>
	[Serializable]
	public class EventReminderEntity : EventEntityBase {
		public string Username;
		public string Subject="";
		public string BodyText="";
		public DateTime TimeOccurredUTC=DateTime.UtcNow;
		public DateTime? SnoozeTimeUTC;
		/// <summary>
		/// Kept in memory only, never written to the file.
		/// </summary>
		public bool IsInternal;

		public bool IsSnoozed {
			get { return SnoozeTimeUTC!=null && DateTime.UtcNow<=SnoozeTimeUTC; }
		}

		public void Save(ConfigUser user) {
			Save(user, AccessLevelType.UserLevel);
		}

		public void Save(ConfigUser user, AccessLevelType level) {
			Username=GetOwnerKey(user, level);
			EventReminderHandler.Save(this, true);
		}
	}
}
