/*
 * Writes a list of event hooks to an XML file and reads them back. Each hook becomes an EventHook
 * element under an EventHooks root, with a Condition child per condition and an Action child per
 * action, and each action holds an Input child per input; every field is an attribute. Null
 * strings are written as empty attributes and time spans as tick counts. Reading casts each
 * attribute back, so an empty attribute comes back as "", not null.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Xml.Linq;

namespace EvbeDex.Events
{
	/// <summary>
	/// Stores hooks, with their conditions, actions and inputs, in an XML file.
	/// </summary>
	public static class XmlSerializer
	{
		public static void SerializeHooksToDisk(List<EventHook> hooks, string filename)
		{
			XElement root = new XElement("EventHooks");
			foreach (EventHook h in hooks)
			{
				// XAttribute rejects a null value, so every string that may be null is written as
				// "" instead.
				XElement hook = new XElement("EventHook",
					new XAttribute("Guid", h.Guid), new XAttribute("Name", h.Name ?? ""), new XAttribute("Owner", h.Owner ?? ""),
					new XAttribute("GroupID", h.GroupID ?? ""), new XAttribute("EventGroup", h.EventGroup ?? ""),
					new XAttribute("EventGuid", h.EventGuid), new XAttribute("Repeating", h.Repeating),
					new XAttribute("RepeatFrequency", h.RepeatFrequency.Ticks));
				foreach (EventCondition c in h.Conditions)
				{
					// The full type name is the first argument ConditionFactory gets when reading,
					// which is how the condition's class is chosen again. Values use the invariant
					// culture, so 1.5 is stored as "1.5" under every locale.
					hook.Add(new XElement("Condition", new XAttribute("Type", c.GetType().FullName), new XAttribute("Key", c.Key),
						new XAttribute("DescriptionResourceId", c.DescriptionResourceId ?? ""),
						new XAttribute("Value1", Convert.ToString(c.GetValue1(), CultureInfo.InvariantCulture)),
						new XAttribute("Value2", Convert.ToString(c.GetValue2(), CultureInfo.InvariantCulture)),
						new XAttribute("Condition", c.GetCondition())));
				}
				foreach (EventAction a in h.Actions)
				{
					XElement action = new XElement("Action", new XAttribute("Key", a.Key), new XAttribute("ResourceID", a.ResourceID ?? ""),
						new XAttribute("Guid", a.Guid), new XAttribute("Constrained", a.Constrained),
						new XAttribute("ConstraintKey", a.ConstraintKey ?? ""), new XAttribute("ConstraintFrequency", a.ConstraintFrequency.Ticks));
					foreach (ActionInput i in a.Inputs)
					{
						action.Add(new XElement("Input", new XAttribute("DescriptionResourceId", i.DescriptionResourceId ?? ""),
							new XAttribute("Key", i.Key), new XAttribute("Value", i.Value ?? ""), new XAttribute("Hidden", i.Hidden),
							new XAttribute("PrefillKey", i.PrefillKey ?? ""), new XAttribute("InputType", i.InputType)));
					}
					hook.Add(action);
				}
				root.Add(hook);
			}
			new XDocument(root).Save(filename);
		}

		/// <summary>
		/// Adds the hooks stored in the file to data, and the numbers of their events to
		/// eventsLoaded. A missing file adds nothing.
		/// </summary>
		public static void DeserializeHooksFromDisk(string filename, List<int> eventsLoaded, ref EventManagerHooks data)
		{
			if (!File.Exists(filename))
			{
				return;
			}
			// A root with no EventHook elements adds nothing.
			foreach (XElement hook in XDocument.Load(filename).Root.Elements("EventHook"))
			{
				EventHook h = new EventHook();
				h.Guid = (string)hook.Attribute("Guid");
				h.Name = (string)hook.Attribute("Name");
				h.Owner = (string)hook.Attribute("Owner");
				h.GroupID = (string)hook.Attribute("GroupID");
				h.EventGroup = (string)hook.Attribute("EventGroup");
				// A missing attribute casts to null for strings, but the int, bool and long casts
				// throw on it.
				h.EventGuid = (int)hook.Attribute("EventGuid");
				h.Repeating = (bool)hook.Attribute("Repeating");
				// Ticks round-trip exactly: one minute was written as 600000000, and new
				// TimeSpan(600000000) is 00:01:00 again.
				h.RepeatFrequency = new TimeSpan((long)hook.Attribute("RepeatFrequency"));
				List<EventCondition> conditions = new List<EventCondition>();
				foreach (XElement c in hook.Elements("Condition"))
				{
					conditions.Add(EventCondition.ConditionFactory((string)c.Attribute("Type"), (string)c.Attribute("DescriptionResourceId"),
						(string)c.Attribute("Key"), (string)c.Attribute("Value1"), (string)c.Attribute("Value2"), (string)c.Attribute("Condition")));
				}
				// Conditions are collected first and handed over in one call, as actions are
				// below.
				h.SetConditions(conditions);
				List<EventAction> actions = new List<EventAction>();
				foreach (XElement a in hook.Elements("Action"))
				{
					EventAction action = new EventAction((string)a.Attribute("Key"), (string)a.Attribute("ResourceID"));
					action.Guid = (string)a.Attribute("Guid");
					action.Constrained = (bool)a.Attribute("Constrained");
					action.ConstraintKey = (string)a.Attribute("ConstraintKey");
					action.ConstraintFrequency = new TimeSpan((long)a.Attribute("ConstraintFrequency"));
					foreach (XElement i in a.Elements("Input"))
					{
						ActionInput input = new ActionInput((string)i.Attribute("DescriptionResourceId"), (string)i.Attribute("Key"), (string)i.Attribute("Value"), (bool)i.Attribute("Hidden"));
						input.PrefillKey = (string)i.Attribute("PrefillKey");
						// The enum was written by name, e.g. via its ToString; a name that no
						// longer exists in ConditionInputType makes Enum.Parse throw.
						input.InputType = (ConditionInputType)Enum.Parse(typeof(ConditionInputType), (string)i.Attribute("InputType"));
						action.Inputs.Add(input);
					}
					actions.Add(action);
				}
				h.SetActions(actions);
				// Hooks are appended to what data already holds; nothing is replaced.
				data.Hooks.Add(h);
				// Each event number is added once, e.g. hooks for events 7, 7 and 9 add 7 and 9,
				// and a number already in the list is not added again.
				if (!eventsLoaded.Contains(h.EventGuid))
				{
					eventsLoaded.Add(h.EventGuid);
				}
			}
		}
	}
}
