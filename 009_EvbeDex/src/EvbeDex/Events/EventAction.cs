using System;
using System.Collections.Generic;

namespace EvbeDex.Events
{
	public enum ConditionInputType
	{
		TEXT,
		SELECTPREFILL,
		ASCIIPREFILL,
		String,
		MultilineString,
		TimeSpan,
		StaticEntry,
		DynamicEntry,
		MultipleEntry,
		DynamicMatchList,
		InputList
	}

	/// <summary>
	/// One value an action is configured with, such as a mail subject.
	/// </summary>
	public class ActionInput
	{
		public string DescriptionResourceId;
		public string Key;
		public string Value;
		public bool Hidden;
		public string PrefillKey = "";
		public ConditionInputType InputType = ConditionInputType.TEXT;

		public ActionInput(string descriptionResourceId, string key, string value) : this(descriptionResourceId, key, value, false)
		{
		}

		public ActionInput(string descriptionResourceId, string key, string value, bool hidden)
		{
			DescriptionResourceId = descriptionResourceId;
			Key = key;
			Value = value ?? "";
			Hidden = hidden;
		}

		public ActionInput Clone()
		{
			return (ActionInput)MemberwiseClone();
		}
	}

	/// <summary>
	/// What a hook does when its event fires. A constrained action runs at most once per
	/// ConstraintFrequency for each value of the event argument named ConstraintKey.
	/// Two actions are equal when their Guids are, so a clone can be removed from a list of clones.
	/// </summary>
	public class EventAction
	{
		public string Key;
		public string ResourceID;
		public string Guid = System.Guid.NewGuid().ToString("N");
		public List<ActionInput> Inputs = new List<ActionInput>();
		public EventRequirements Requires = EventRequirements.None;
		public bool ShowVariables;
		public int? DefaultFrequencyInMinutes;
		public bool Constrained;
		public string ConstraintKey = "constraintkey";
		public TimeSpan ConstraintFrequency = TimeSpan.Zero;

		private Dictionary<string, DateTime> lastRuns = new Dictionary<string, DateTime>(StringComparer.OrdinalIgnoreCase);

		public EventAction(string key, string resourceId)
		{
			Key = key;
			ResourceID = resourceId;
		}

		public ActionInput LastInput
		{
			get { return Inputs[Inputs.Count - 1]; }
		}

		public EventAction Clone()
		{
			EventAction copy = (EventAction)MemberwiseClone();
			copy.Inputs = Inputs.ConvertAll(i => i.Clone());
			copy.lastRuns = new Dictionary<string, DateTime>(StringComparer.OrdinalIgnoreCase);
			return copy;
		}

		/// <summary>
		/// Records a run for the constraint value and tells whether the action may run now.
		/// </summary>
		internal bool TryStartRun(string constraintValue, DateTime now)
		{
			if (!Constrained)
			{
				return true;
			}
			lock (lastRuns)
			{
				DateTime last;
				if (lastRuns.TryGetValue(constraintValue, out last) && now - last < ConstraintFrequency)
				{
					return false;
				}
				lastRuns[constraintValue] = now;
				return true;
			}
		}

		public override bool Equals(object obj)
		{
			EventAction other = obj as EventAction;
			return other != null && string.Equals(Guid, other.Guid, StringComparison.OrdinalIgnoreCase);
		}

		public override int GetHashCode()
		{
			return (Guid ?? "").ToLowerInvariant().GetHashCode();
		}
	}
}
