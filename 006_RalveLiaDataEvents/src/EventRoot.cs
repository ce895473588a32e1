/*
 * Holds the process-wide event manager and the folder its hooks are saved in, and wraps the
 * manager for firing events and managing hooks. Setup must run first: it assigns both static
 * fields, loads saved hooks, then registers actions and events. FireEvent drops repeated events
 * per thread before passing them on. Hooks are saved to a temporary file that is then rotated into
 * place, with the previous file kept as a backup.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Web;

using EvbeDex.Events;

namespace RalveLia.Data.Events
{
	public static class EventRoot
	{
		public static EventManager eventManager;

		public static string Folder;

		/// <summary>
		/// These three fields are per thread, so duplicate suppression only sees earlier calls made
		/// on the same thread.
		/// </summary>
		[ThreadStatic]
		private static List<string> LastArgumentHashes;

		[ThreadStatic]
		private static DateTime LastFireDate;

		[ThreadStatic]
		private static string LastUniquifier;

		public static void FireEvent(int uniquifier, RalveLiaEventTypes eventType, string argumentHash, List<EventArgument> arguments)
		{
			FireEvent(uniquifier.ToString(), eventType, argumentHash, arguments);
		}

		public static void FireEvent(string uniquifier, RalveLiaEventTypes eventType, string argumentHash, List<EventArgument> arguments)
		{
			FireEvent(uniquifier, eventType, argumentHash, arguments, 15);
		}

		public static void FireEvent(string uniquifier, RalveLiaEventTypes eventType, string argumentHash, List<EventArgument> arguments, int totalSeconds)
		{
			Int32 numberOfSeconds = totalSeconds;
			// The set of seen hashes starts fresh when the uniquifier changes or more than
			// totalSeconds have passed; on a thread's first call LastFireDate is still
			// DateTime.MinValue, so this branch runs and the list gets created.
			if (LastUniquifier != uniquifier || (DateTime.UtcNow - LastFireDate).TotalSeconds > numberOfSeconds)
			{
				LastUniquifier = uniquifier;
				LastArgumentHashes = new List<string>();
			}

			// The timestamp is updated even when the event is then dropped, so repeats arriving
			// less than totalSeconds apart keep extending the window.
			LastFireDate = DateTime.UtcNow;
			// The key joins the numeric event type and the lowercased hash, e.g. type 600000 with
			// hash "ABC" gives "600000_abc", so the same hash under another event type is not a
			// repeat.
			argumentHash = ((Int32)eventType).ToString() + "_" + argumentHash.ToLowerInvariant();
			if (LastArgumentHashes.Contains(argumentHash))
			{
				return;
			}

			LastArgumentHashes.Add(argumentHash);
			// This appends to the caller's list, so the uniquifier reaches the manager as the
			// constraintkey argument.
			arguments.Add(new EventArgumentString("constraintkey", uniquifier));
			eventManager.FireEvent((Int32)eventType, arguments);
		}

		public static void Setup(string folder, LogEvent logger)
		{
			try
			{
				Folder = folder;
				// The field is assigned before LoadHooks runs, because the LoadHooks callback
				// reads eventManager to build its result.
				eventManager = new EventManager(logger, SaveHooks, LoadHooks);
				eventManager.LoadHooks();
				RegisterActions();
				RegisterEvents();
			}
			catch (Exception)
			{
				throw;
			}
		}

		private static void RegisterActions()
		{
			EventRegistration.RegisterActions(eventManager);
		}

		private static void RegisterEvents()
		{
			EventRegistration.RegisterEvents(eventManager);
		}

		private static void SaveHooks(List<EventHook> Hooks, string groupID, Int32 defaultsLoaded)
		{
			string filename = Path.Combine(Folder, "eventHooks.xml");
			string tempFilename = Path.Combine(Folder, "eventHooks_temp.xml");
			string backupFilename = Path.Combine(Folder, "eventHooks_bak.xml");

			XmlSerializer.SerializeHooksToDisk(Hooks, tempFilename);

			if (!CommitTempFile(tempFilename, backupFilename, filename))
			{
				// If the commit failed after the live file was moved to the backup, the backup is
				// copied back so a hooks file still exists before the error is raised.
				if (!File.Exists(filename) && File.Exists(backupFilename))
				{
					File.Copy(backupFilename, filename);
				}

				throw new IOException("Event hooks could not be saved.");
			}
		}

		private static EventManagerHooks LoadHooks()
		{
			EventManagerHooks data = new EventManagerHooks(eventManager);
			string filename = Path.Combine(Folder, "eventHooks.xml");

			XmlSerializer.DeserializeHooksFromDisk(filename, new List<Int32>(), ref data);
			return data;
		}

		public static void RemoveEventHook(string guid)
		{
			eventManager.UnhookEvent(guid);
		}

		public static void AddEventHook(EventHook hook)
		{
			eventManager.HookEvent(hook);
		}

		/// <summary>
		/// The hooks of an owner: "" for the system, a site id, or a user name.
		/// </summary>
		public static List<EventHook> GetEventHooksByOwner(string owner)
		{
			return eventManager.GetHooksByOwner(owner);
		}

		public static List<EventHook> GetEventHooksByOwner(Int32? owner)
		{
			// A null owner maps to the system owner ""; e.g. 12 becomes "12".
			return eventManager.GetHooksByOwner(owner.HasValue ? owner.Value.ToString() : "");
		}

		public static List<string> GetEventCategories(bool systemLevel)
		{
			List<string> categories = new List<string>();
			List<Int32> eventsLoaded = new List<Int32>();

			// Any failure from the manager yields the empty list instead of an exception.
			try
			{
				categories = eventManager.GetCategories(systemLevel, false, false, eventsLoaded);
				categories.Sort();
			}
			catch
			{ }

			return categories;
		}

		public static List<string> GetSystemEventCategories()
		{
			return GetEventCategories(true);
		}

		public static List<string> GetSiteEventCategories()
		{
			return GetEventCategories(false);
		}

		public static List<string> GetUserEventCategories()
		{
			return GetEventCategories(false);
		}

		public static EventHook GetEventHookByGuid(string guid)
		{
			return eventManager.GetHookByGuid(guid);
		}

		public static List<Event> GetEventsByCategory(string category)
		{
			List<Int32> eventsLoaded = new List<Int32>();
			List<Event> events = eventManager.GetEvents(category, eventsLoaded);
			return events;
		}

		public static Dictionary<Int32, Event> GetEventList()
		{
			return eventManager.GetEventListClone();
		}

		public static EvbeDex.Events.Event GetEventByGuid(string guid)
		{
			return eventManager.GetEvent(guid);
		}

		public static bool CommitTempFile(string TempFilename, string BackupFilename, string ActualFilename)
		{
			try
			{
				// Rotates the files: the old backup is deleted, the live file becomes the backup,
				// and the temporary file becomes the live file. Without a temporary file nothing
				// changes and true is returned, while any exception returns false.
				if (System.IO.File.Exists(TempFilename))
				{
					if (System.IO.File.Exists(BackupFilename))
					{
						System.IO.File.Delete(BackupFilename);
					}

					if (System.IO.File.Exists(ActualFilename))
					{
						System.IO.File.Move(ActualFilename, BackupFilename);
					}

					System.IO.File.Move(TempFilename, ActualFilename);
				}
			}
			catch (Exception)
			{
				return false;
			}

			return true;
		}
	}
}
