using System;
using System.Collections.Generic;
using System.Globalization;

namespace EvbeDex.Events
{
	/// <summary>
	/// A test a hook makes on the argument of the fired event named Key. This base compares text;
	/// subclasses compare other kinds of values. Conditions are made by type name through
	/// ConditionFactory, so hooks can be stored and loaded.
	/// </summary>
	public class EventCondition
	{
		public string Key = "";
		public string DescriptionResourceId = "";
		public string PrefillKey = "";
		public bool Hidden;
		public bool ShowInVariablesList = true;
		public EventRequirements Requirements = EventRequirements.None;
		public ConditionInputType InputType = ConditionInputType.StaticEntry;

		protected string value1 = "";
		protected string value2 = "";
		protected string condition = "";

		public static EventCondition ConditionFactory(string typeName, string descriptionResourceId, string key, string value1, string value2, string condition)
		{
			Type type = typeof(EventCondition).Assembly.GetType(typeName, false, true);
			if (type == null || !typeof(EventCondition).IsAssignableFrom(type))
			{
				type = typeof(EventCondition);
			}
			EventCondition c = (EventCondition)Activator.CreateInstance(type);
			c.DescriptionResourceId = descriptionResourceId;
			c.Key = key;
			c.value1 = value1 ?? "";
			c.value2 = value2 ?? "";
			c.condition = condition ?? "";
			return c;
		}

		/// <summary>
		/// The comparisons this kind of condition offers.
		/// </summary>
		public virtual List<string> GetConditions()
		{
			return new List<string> { "Equals", "NotEquals", "Contains" };
		}

		public string GetCondition()
		{
			return condition;
		}

		public virtual object GetValue1()
		{
			return value1;
		}

		public virtual object GetValue2()
		{
			return value2;
		}

		/// <summary>
		/// Whether the argument's value passes; a missing argument (null) never does.
		/// </summary>
		public virtual bool IsMet(object argumentValue)
		{
			if (argumentValue == null)
			{
				return false;
			}
			string text = Convert.ToString(argumentValue, CultureInfo.InvariantCulture);
			switch (condition)
			{
				case "NotEquals":
					return !string.Equals(text, value1, StringComparison.OrdinalIgnoreCase);
				case "Contains":
					return text.IndexOf(value1, StringComparison.OrdinalIgnoreCase) >= 0;
				default:
					return string.Equals(text, value1, StringComparison.OrdinalIgnoreCase);
			}
		}

		public EventCondition Clone()
		{
			return (EventCondition)MemberwiseClone();
		}
	}

	/// <summary>
	/// Time of day (UTC) at which the event occurred. The values are TimeSpan ticks; "Between"
	/// includes both ends, "Outside" is the rest of the day.
	/// </summary>
	public class EventConditionTime : EventCondition
	{
		public override List<string> GetConditions()
		{
			return new List<string> { "Between", "Outside" };
		}

		public override object GetValue1()
		{
			return long.Parse(value1, CultureInfo.InvariantCulture);
		}

		public override object GetValue2()
		{
			return long.Parse(value2, CultureInfo.InvariantCulture);
		}

		public override bool IsMet(object argumentValue)
		{
			if (!(argumentValue is DateTime))
			{
				return false;
			}
			long t = ((DateTime)argumentValue).TimeOfDay.Ticks;
			bool between = t >= (long)GetValue1() && t <= (long)GetValue2();
			return condition == "Outside" ? !between : between;
		}
	}
}
