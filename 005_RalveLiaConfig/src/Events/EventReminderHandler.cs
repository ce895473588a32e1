/*
 * Keeps reminders in a static GUID-keyed dictionary guarded by evtLocker, which the static
 * constructor fills from the XML file. Each change updates the dictionary under the lock first.
 * Writing the file is then handed to a new background thread that rewrites every non-internal
 * reminder, so a call can return before the file changes. The ConfigUser overloads turn a user and
 * access level into an owner key with EventEntityBase.GetOwnerKey, then reuse the string-keyed
 * methods that match it against Username. File errors are swallowed.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using System.Web;
using System.Xml;
using EvbeDex.Common.ExtensionMethods;

namespace RalveLia.Config.Events {
	/// <summary>
	/// Keeps event reminders in memory keyed by GUID and persists them to
	/// Events/EventReminders.xml in the config path (App_Data/Config) on background threads.
	/// </summary>
	public class EventReminderHandler {
		/// <summary>
		/// Each read makes sure the config folder, its Events subfolder and the file exist,
		/// creating the file with an empty Reminders root, so a first write or load finds a
		/// readable document.
		/// </summary>
		private static string StoragePath {
			get {
				string path = AppConfigFile.ConfigPath;
				if (!Directory.Exists(path)) {
					Directory.CreateDirectory(path);
				}

				if (!Directory.Exists(Path.Combine(path, "Events"))) {
					Directory.CreateDirectory(Path.Combine(path, "Events"));
				}
				path = Path.Combine(path, "Events");

				string fullPath = Path.Combine(path, "EventReminders.xml");
				if (!File.Exists(fullPath)) {
					XmlTextWriter writer = new XmlTextWriter(fullPath, null);
					writer.WriteStartDocument();
					writer.WriteStartElement("Reminders");
					writer.WriteEndElement();
					writer.Flush();
					writer.Close();
				}

				return fullPath;
			}
		}

		/// <summary>
		/// Shared by every thread; DeleteAll swaps in a new dictionary, so read or replace it only
		/// while holding evtLocker.
		/// </summary>
		private static Dictionary<string, EventReminderEntity> EventRemindersCollection = new Dictionary<string, EventReminderEntity>();
		private static object evtLocker = new object();

		/// <summary>
		/// Runs once before the class is first used, so the first call already sees the reminders
		/// stored in the file.
		/// </summary>
		static EventReminderHandler() {
			LoadFromFile();
		}

		/// <summary>
		/// Only a reminder whose GUID is not yet stored gets TimeOccurredUTC set to now; a re-saved
		/// reminder replaces the stored object and keeps whatever time it carries, which is what
		/// GetNewCount compares.
		/// </summary>
		public static void Save(EventReminderEntity reminder, bool writeToFile) {
			lock (evtLocker) {
				if (!EventRemindersCollection.ContainsKey(reminder.GUID)) {
					reminder.TimeOccurredUTC = DateTime.UtcNow;
				}
				EventRemindersCollection[reminder.GUID] = reminder;
			}

			// The write runs outside the lock on its own thread, so several quick saves start
			// several threads that each take the lock and rewrite the whole file.
			if (writeToFile) {
				StartBackgroundThread(WriteToFile);
			}
		}

		public static void Delete(string guid, bool writeToFile) {
			lock (evtLocker) {
				if (EventRemindersCollection.ContainsKey(guid)) {
					EventRemindersCollection.Remove(guid);
				}
			}

			if (writeToFile) {
				StartBackgroundThread(WriteToFile);
			}
		}

		public static void DeleteAll(string username, bool writeToFile) {
			Dictionary<string, EventReminderEntity> results;
			lock (evtLocker) {
				results = new Dictionary<string, EventReminderEntity>();
				foreach (KeyValuePair<string, EventReminderEntity> kvp in EventRemindersCollection) {
					if (kvp.Value.Username != username) {
						results.Add(kvp.Key, kvp.Value);
					}
				}
				EventRemindersCollection = results;
			}

			if (writeToFile) {
				StartBackgroundThread(WriteToFile);
			}
		}

		public static int GetCount(string username) {
			lock (evtLocker) {
				int count = 0;
				foreach (KeyValuePair<string, EventReminderEntity> kvp in EventRemindersCollection) {
					if (kvp.Value.Username == username) {
						count++;
					}
				}
				return count;
			}
		}

		/// <summary>
		/// Counts only reminders strictly later than lastCheckDate, compared as given: a reminder
		/// at exactly the check time is not new.
		/// </summary>
		public static int GetNewCount(string username, DateTime lastCheckDate) {
			lock (evtLocker) {
				int count = 0;
				foreach (KeyValuePair<string, EventReminderEntity> kvp in EventRemindersCollection) {
					if (kvp.Value.Username == username && kvp.Value.TimeOccurredUTC > lastCheckDate) {
						count++;
					}
				}
				return count;
			}
		}

		/// <summary>
		/// Returns the stored object itself, so changes made to it show in memory at once but reach
		/// the file only with the next write.
		/// </summary>
		public static EventReminderEntity Get(string guid) {
			EventReminderEntity reminder = null;
			lock (evtLocker) {
				if (EventRemindersCollection.ContainsKey(guid)) {
					reminder = EventRemindersCollection[guid];
				}
			}
			return reminder;
		}

		public static List<EventReminderEntity> GetAll(string username) {
			List<EventReminderEntity> results = new List<EventReminderEntity>();
			lock (evtLocker) {
				foreach (KeyValuePair<string, EventReminderEntity> kvp in EventRemindersCollection) {
					if (kvp.Value.Username == username) {
						results.Add(kvp.Value);
					}
				}
			}
			return results;
		}

		public static bool Exists (string guid) {
			bool exists = false;
			lock (evtLocker) {
				exists = EventRemindersCollection.ContainsKey(guid);
			}
			return exists;
		}

		public static void Delete(ConfigUser user, EventEntityBase.AccessLevelType level, string guid) {
			EventReminderEntity reminder = Get(user, level, guid);
			if (reminder != null) {
				Delete(reminder.GUID, true);
			}
		}

		/// <summary>
		/// Deletes the owner's snoozed reminders, or the ones not snoozed.
		/// </summary>
		public static void DeleteAll(ConfigUser user, EventEntityBase.AccessLevelType level, bool snoozed) {
			// GetAll hands back a separate list, so deleting while looping is fine; each delete
			// skips the write and one Commit writes the file at the end.
			foreach (EventReminderEntity reminder in GetAll(user, level)) {
				if (reminder.IsSnoozed == snoozed) {
					Delete(reminder.GUID, false);
				}
			}
			Commit();
		}

		public static int GetCount(ConfigUser user, EventEntityBase.AccessLevelType level) {
			return GetCount(EventEntityBase.GetOwnerKey(user, level));
		}

		public static EventReminderEntity Get(ConfigUser user, EventEntityBase.AccessLevelType level, string guid) {
			EventReminderEntity reminder = Get(guid);
			// Null both when the GUID is unknown and when the reminder belongs to another owner
			// key.
			return reminder != null && reminder.Username == EventEntityBase.GetOwnerKey(user, level) ? reminder : null;
		}

		public static List<EventReminderEntity> GetAll(ConfigUser user, EventEntityBase.AccessLevelType level) {
			return GetAll(EventEntityBase.GetOwnerKey(user, level));
		}

		public static void Commit() {
			EventReminderHandler.StartBackgroundThread(WriteToFile);
		}

		/// <summary>
		/// Reading merges into the dictionary by GUID, so entries absent from the file stay in
		/// memory.
		/// </summary>
		public static void Load() {
			EventReminderHandler.StartBackgroundThread(LoadFromFile);
		}

		private static void StartBackgroundThread(ThreadStart method) {
			if (method == null || method.Method == null)
				return;

			Thread t = new Thread(method);
			t.IsBackground = true;
			t.Name = "EventReminderHandlerBGThread";
			t.Start();
		}

		private static void WriteToFile() {
			FileInfo fi = new FileInfo(StoragePath);
			if (fi == null || (fi.Exists && !fi.Extension.ToUpperInvariant().Contains("XML")))
				return;

			try {
				lock (evtLocker) {
					// The whole file is rebuilt while the lock is held, so no change lands
					// mid-write; reminders with IsInternal set are skipped and live only in
					// memory.
					XmlTextWriter writer = new XmlTextWriter(StoragePath, null);
					writer.WriteStartDocument();
					writer.WriteStartElement("Reminders");

					foreach (KeyValuePair<string, EventReminderEntity> kvp in EventRemindersCollection) {
						if (kvp.Value.IsInternal) {
							continue;
						}

						writer.WriteStartElement("Reminder");
						writer.WriteAttributeString("guid", kvp.Value.GUID);
						// A null username is written as the text null and comes back from
						// LoadFromFile as that text.
						writer.WriteAttributeString("username", (kvp.Value.Username ?? "null"));
						writer.WriteAttributeString("subject", kvp.Value.Subject);
						writer.WriteAttributeString("bodytext", kvp.Value.BodyText);
						// Times use the current culture's default format, which the
						// current-culture DateTime.TryParse in LoadFromFile reads back.
						writer.WriteAttributeString("timeoccurredutc", kvp.Value.TimeOccurredUTC.ToString());
						writer.WriteAttributeString("snoozetimeutc", (kvp.Value.SnoozeTimeUTC != null ? kvp.Value.SnoozeTimeUTC.ToString() : "null"));
						writer.WriteEndElement();
					}

					writer.WriteEndElement();
					writer.Close();
				}
			} catch { }
		}

		private static void LoadFromFile() {
			FileInfo fi = new FileInfo(StoragePath);
			if (fi == null || (fi.Exists && !fi.Extension.ToUpperInvariant().Contains("XML")))
				return;

			try {
				lock (evtLocker) {
					XmlTextReader reader = new XmlTextReader(StoragePath);
					reader.XmlResolver = null;
					while (reader.Read()) {
						XmlNodeType type = reader.NodeType;
						if (type == XmlNodeType.Element && reader.Name == "Reminder") {
							EventReminderEntity reminder = new EventReminderEntity();
							reminder.GUID = reader["guid"];
							reminder.Subject = reader["subject"];
							reminder.BodyText = reader["bodytext"];
							reminder.Username = reader["username"];

							DateTime result = DateTime.MinValue;
							// A time that does not parse, or parses to DateTime.MinValue, leaves
							// the value the new entity starts with.
							if (DateTime.TryParse(reader["timeoccurredutc"], out result) && result != DateTime.MinValue) {
								reminder.TimeOccurredUTC = result;
							}

							string str = reader["snoozetimeutc"];
							if (str.EqualsInvariant("null")) {
								reminder.SnoozeTimeUTC = null;
							} else if (DateTime.TryParse(str, out result) && result != DateTime.MinValue) {
								reminder.SnoozeTimeUTC = result;
							}

							// Reminders whose guid attribute is empty are not added.
							if (reminder.GUID.Length > 0) {
								EventRemindersCollection[reminder.GUID] = reminder;
							}
						}
					}
					reader.Close();
				}
			} catch { }
		}
	}
}
