using System;
using System.Collections.Generic;
using System.Globalization;
using EvbeDex.Web;

namespace RalveLia.Config.Events {
	/// <summary>
	/// Reminders the program itself raises, and the script that opens the alerts popup when one
	/// falls due.
	/// </summary>
	public static class EventInterfaceHelper {
		private static readonly Dictionary<string, DateTime> lastChecks=new Dictionary<string, DateTime>();

		/// <summary>
		/// Adds a reminder from the program (updates, licence notices) for the system's alerts.
		/// </summary>
		public static void AddManualSystemReminder(ConfigUser user, EventReminderEntity reminder) {
			reminder.Save(user, EventEntityBase.AccessLevelType.SystemLevel);
		}

		/// <summary>
		/// The script that opens the alerts popup when, at any of the levels, a reminder occurred
		/// or came out of its snooze since the user's last check; "" when none did. The first check
		/// of a user only marks the time.
		/// </summary>
		public static string GetAutoRemindersScript(ConfigUser user, List<EventEntityBase.AccessLevelType> levels) {
			string userKey=user.SiteID.ToString(CultureInfo.InvariantCulture) + ":" + user.UserName.ToLowerInvariant();
			DateTime now=DateTime.UtcNow;
			DateTime lastCheck;
			lock(lastChecks) {
				bool known=lastChecks.TryGetValue(userKey, out lastCheck);
				lastChecks[userKey]=now;
				if(!known) {
					return "";
				}
			}
			foreach(EventEntityBase.AccessLevelType level in levels) {
				foreach(EventReminderEntity reminder in EventReminderHandler.GetAll(user, level)) {
					DateTime due=reminder.SnoozeTimeUTC ?? reminder.TimeOccurredUTC;
					if(due>lastCheck && due<=now) {
						return string.Format("GenericPopup('{0}Alerts/frmAlertPopup.aspx?auto=true', 'AlertsPopup', 'width=600,height=500,resizable=no,scrollbars=no,status=no,toolbar=no');", WebPath.VirtualAppPath);
					}
				}
			}
			return "";
		}
	}
}
