using System;

namespace EvbeDex.Common.Events
{
	/// <summary>
	/// An alert shown to the user in a popup; it is due again once its snooze time has passed.
	/// </summary>
	[Serializable]
	public class PopupAlertItem
	{
		public DateTime SnoozeTimeUTC { get; set; }
	}
}
