using System.Collections.Generic;

namespace EvbeDex.Events
{
	/// <summary>
	/// Who may attach a hook to an event, or use one of its conditions or actions.
	/// </summary>
	public enum EventRequirements
	{
		None,
		Global,
		Server,
		System,
		DatabaseSite,
		SysAdminLogin,
		SysAdminLevelEvent
	}

	/// <summary>
	/// An event type that hooks attach to: its conditions, the arguments it is fired with and the
	/// actions a hook may run. EventId is the number it is registered and fired under.
	/// </summary>
	public class Event
	{
		public string Guid;
		public string NameResourceId;
		public string CategoryResourceId;
		public string DescriptionResourceId;
		public EventRequirements Requirements;
		public int EventId;
		// Minutes between two runs of one action: the least a hook may choose, and the preset.
		public int MinFrequency = 0;
		public int DefaultFrequency = 5;
		public List<EventCondition> Conditions = new List<EventCondition>();
		public List<EventArgument> Arguments = new List<EventArgument>();
		public List<EventAction> PossibleActions = new List<EventAction>();

		public Event(string guid, string nameResourceId, string categoryResourceId, string descriptionResourceId, EventRequirements requirements)
		{
			Guid = guid;
			NameResourceId = nameResourceId;
			CategoryResourceId = categoryResourceId;
			DescriptionResourceId = descriptionResourceId;
			Requirements = requirements;
		}

		/// <summary>
		/// System and SysAdminLogin are the system administrator's (the alert editors offer the
		/// rest, server events included, at every level).
		/// </summary>
		internal bool IsSystemOnly
		{
			get { return Requirements == EventRequirements.System || Requirements == EventRequirements.SysAdminLogin; }
		}

		internal bool NeedsSite
		{
			get { return Requirements == EventRequirements.DatabaseSite || Requirements == EventRequirements.SysAdminLevelEvent; }
		}
	}
}
