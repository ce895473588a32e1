using System;
using System.Collections.Generic;
using System.Globalization;

namespace EvbeDex.Events
{
	public delegate void LogEvent(string message);

	public delegate void SaveHooksHandler(List<EventHook> hooks, string groupID, int defaultsLoaded);

	public delegate EventManagerHooks LoadHooksHandler();

	/// <summary>
	/// Carries out a registered action for a hook whose event fired. The action's inputs already
	/// have their #key# variables replaced by the values of the event's arguments.
	/// </summary>
	public delegate void EventActionHandler(EventHook hook, EventAction action, List<EventArgument> arguments);

	/// <summary>
	/// The hooks a store holds, as handed to and from the manager.
	/// </summary>
	public class EventManagerHooks
	{
		public readonly EventManager Manager;
		public List<EventHook> Hooks = new List<EventHook>();
		public string GroupID = "";
		public int DefaultsLoaded;

		public EventManagerHooks(EventManager manager)
		{
			Manager = manager;
		}
	}

	/// <summary>
	/// Keeps the registered events and actions and the hooks attached to them. FireEvent runs
	/// the actions of each hook whose conditions the fired arguments meet; every change to the
	/// hooks is handed to the save callback.
	/// </summary>
	public class EventManager
	{
		private const string EventOccurredKey = "eventoccured";

		private readonly LogEvent logger;
		private readonly SaveHooksHandler saveHooks;
		private readonly LoadHooksHandler loadHooks;
		private readonly object sync = new object();
		private readonly Dictionary<int, Event> events = new Dictionary<int, Event>();
		private readonly Dictionary<string, EventAction> actions = new Dictionary<string, EventAction>(StringComparer.OrdinalIgnoreCase);
		private readonly Dictionary<string, EventActionHandler> actionHandlers = new Dictionary<string, EventActionHandler>(StringComparer.OrdinalIgnoreCase);
		private List<EventHook> hooks = new List<EventHook>();
		private string groupID = "";
		private int defaultsLoaded;

		public EventManager(LogEvent logger, SaveHooksHandler saveHooks, LoadHooksHandler loadHooks)
		{
			this.logger = logger;
			this.saveHooks = saveHooks;
			this.loadHooks = loadHooks;
		}

		public void LoadHooks()
		{
			EventManagerHooks data = loadHooks();
			lock (sync)
			{
				hooks = new List<EventHook>(data.Hooks);
				groupID = data.GroupID;
				defaultsLoaded = data.DefaultsLoaded;
			}
		}

		public void RegisterEvent(int eventId, Event eventData)
		{
			eventData.EventId = eventId;
			lock (sync)
			{
				events[eventId] = eventData;
			}
		}

		public void RegisterAction(EventAction action, EventActionHandler handler)
		{
			lock (sync)
			{
				actions[action.Key] = action;
				actionHandlers[action.Key] = handler;
			}
		}

		public EventAction GetAction(string key)
		{
			lock (sync)
			{
				EventAction action;
				return actions.TryGetValue(key, out action) ? action : null;
			}
		}

		public void FireEvent(int eventId, List<EventArgument> arguments)
		{
			DateTime now = DateTime.UtcNow;
			List<EventHook> fired;
			lock (sync)
			{
				fired = hooks.FindAll(h => h.EventGuid == eventId);
			}
			foreach (EventHook hook in fired)
			{
				if (!hook.Conditions.TrueForAll(c => c.IsMet(ArgumentValue(c.Key, arguments, now))))
				{
					continue;
				}
				foreach (EventAction action in hook.Actions)
				{
					EventActionHandler handler;
					lock (sync)
					{
						actionHandlers.TryGetValue(action.Key, out handler);
					}
					if (handler == null)
					{
						Log("Event " + eventId + ": no action registered as " + action.Key);
						continue;
					}
					if (!action.TryStartRun(Convert.ToString(ArgumentValue(action.ConstraintKey, arguments, now), CultureInfo.InvariantCulture) ?? "", now))
					{
						continue;
					}
					try
					{
						handler(hook, WithVariables(action, arguments, now), arguments);
						Log("Event " + eventId + ": hook " + hook.Name + " ran " + action.Key);
					}
					catch (Exception ex)
					{
						Log("Event " + eventId + ": hook " + hook.Name + " failed in " + action.Key + ": " + ex.Message);
					}
				}
			}
		}

		public void HookEvent(EventHook hook)
		{
			lock (sync)
			{
				hooks.RemoveAll(h => string.Equals(h.Guid, hook.Guid, StringComparison.OrdinalIgnoreCase));
				hooks.Add(hook);
			}
			Save();
		}

		public void UnhookEvent(string guid)
		{
			lock (sync)
			{
				hooks.RemoveAll(h => string.Equals(h.Guid, guid, StringComparison.OrdinalIgnoreCase));
			}
			Save();
		}

		public EventHook GetHookByGuid(string guid)
		{
			lock (sync)
			{
				return hooks.Find(h => string.Equals(h.Guid, guid, StringComparison.OrdinalIgnoreCase));
			}
		}

		public List<EventHook> GetHooksByOwner(string owner)
		{
			lock (sync)
			{
				return hooks.FindAll(h => string.Equals(h.Owner, owner, StringComparison.OrdinalIgnoreCase));
			}
		}

		/// <summary>
		/// The categories of the events open at the level: at system level those that need no
		/// site, otherwise those that are not for the system administrator only; all events when
		/// allEvents. The ids of the events counted are added to eventsLoaded.
		/// </summary>
		public List<string> GetCategories(bool systemLevel, bool allEvents, bool includeBlank, List<int> eventsLoaded)
		{
			List<string> categories = new List<string>();
			lock (sync)
			{
				foreach (Event e in events.Values)
				{
					if (!allEvents && (systemLevel ? e.NeedsSite : e.IsSystemOnly))
					{
						continue;
					}
					if (!includeBlank && string.IsNullOrEmpty(e.CategoryResourceId))
					{
						continue;
					}
					eventsLoaded.Add(e.EventId);
					if (!categories.Contains(e.CategoryResourceId))
					{
						categories.Add(e.CategoryResourceId);
					}
				}
			}
			return categories;
		}

		public List<Event> GetEvents(string category, List<int> eventsLoaded)
		{
			List<Event> list = new List<Event>();
			lock (sync)
			{
				foreach (Event e in events.Values)
				{
					if (string.Equals(e.CategoryResourceId, category, StringComparison.OrdinalIgnoreCase))
					{
						eventsLoaded.Add(e.EventId);
						list.Add(e);
					}
				}
			}
			return list;
		}

		public Event GetEvent(string guid)
		{
			lock (sync)
			{
				foreach (Event e in events.Values)
				{
					if (string.Equals(e.Guid, guid, StringComparison.OrdinalIgnoreCase))
					{
						return e;
					}
				}
			}
			return null;
		}

		public Dictionary<int, Event> GetEventListClone()
		{
			lock (sync)
			{
				return new Dictionary<int, Event>(events);
			}
		}

		private void Save()
		{
			List<EventHook> copy;
			lock (sync)
			{
				copy = new List<EventHook>(hooks);
			}
			if (saveHooks != null)
			{
				saveHooks(copy, groupID, defaultsLoaded);
			}
		}

		private void Log(string message)
		{
			if (logger != null)
			{
				logger(message);
			}
		}

		/// <summary>
		/// The value a condition or constraint tests: the time of firing for "eventoccured",
		/// else the argument of that key, or null.
		/// </summary>
		private static object ArgumentValue(string key, List<EventArgument> arguments, DateTime now)
		{
			if (string.Equals(key, EventOccurredKey, StringComparison.OrdinalIgnoreCase))
			{
				return now;
			}
			EventArgument argument = arguments.Find(a => string.Equals(a.Key, key, StringComparison.OrdinalIgnoreCase));
			return argument == null ? null : argument.Value;
		}

		private static EventAction WithVariables(EventAction action, List<EventArgument> arguments, DateTime now)
		{
			EventAction run = action.Clone();
			foreach (ActionInput input in run.Inputs)
			{
				input.Value = input.Value.Replace("#" + EventOccurredKey + "#", now.ToString("u", CultureInfo.InvariantCulture));
				foreach (EventArgument a in arguments)
				{
					input.Value = input.Value.Replace("#" + a.Key + "#", Convert.ToString(a.Value, CultureInfo.InvariantCulture));
				}
			}
			return run;
		}
	}
}
