namespace EvbeDex.Common.Logging
{
	/// <summary>
	/// Importance of a log entry, from the most verbose (lowest) to the most severe (highest).
	/// </summary>
	public enum LogLevels
	{
		ExtremeDebug = -1000,
		Normal = 0,
		Unknown = 1,
		Success = 10,
		Error = 100,
		Critical = 500,
		Fatal = 900,
		FatalError = 1000
	}
}
