namespace EvbeDex.Common
{
	/// <summary>
	/// Trace levels for the trace logs; an entry is written when its level is at least the
	/// configured logging level.
	/// </summary>
	public static class TraceLevelTypes
	{
		/// <summary>
		/// The level exceptions are traced at, so they pass every threshold below it.
		/// </summary>
		public const int ExceptionsOnly = 99;
	}
}
