using System;
using System.Collections.Generic;

namespace EvbeDex.Events
{
	/// <summary>
	/// An alert: when the event numbered EventGuid fires and every condition is met, the actions
	/// run. Owner is "" for system hooks, a site id for site hooks or a user name for user hooks.
	/// </summary>
	public class EventHook
	{
		public string Guid = System.Guid.NewGuid().ToString("N");
		public string Name = "";
		public string Owner = "";
		public string GroupID = "";
		public string EventGroup = "";
		public int EventGuid;
		public bool Repeating;
		public TimeSpan RepeatFrequency = TimeSpan.Zero;

		private List<EventAction> actions = new List<EventAction>();
		private List<EventCondition> conditions = new List<EventCondition>();
		private Dictionary<string, EventCondition> conditionsByKey = new Dictionary<string, EventCondition>(StringComparer.OrdinalIgnoreCase);

		public Dictionary<string, EventCondition> ConditionsByKey
		{
			get { return conditionsByKey; }
		}

		public void SetActions(List<EventAction> list)
		{
			actions = new List<EventAction>(list);
		}

		public void SetConditions(List<EventCondition> list)
		{
			conditions = new List<EventCondition>(list);
			conditionsByKey = new Dictionary<string, EventCondition>(StringComparer.OrdinalIgnoreCase);
			foreach (EventCondition c in conditions)
			{
				conditionsByKey[c.Key] = c;
			}
		}

		public List<EventAction> GetActionsClone()
		{
			return actions.ConvertAll(a => a.Clone());
		}

		public List<EventCondition> GetConditionsClone()
		{
			return conditions.ConvertAll(c => c.Clone());
		}

		internal List<EventAction> Actions
		{
			get { return actions; }
		}

		internal List<EventCondition> Conditions
		{
			get { return conditions; }
		}
	}
}
