using System;
using System.Diagnostics;

namespace RalveLia.Config.Remoting.POCO {
	/// <summary>
	/// The import settings of a service, as shown and changed in the web UI.
	/// </summary>
	[Serializable]
	public class ServiceConfigurationInfo {
		public bool DefaultCustomProfileServerSetting;
		public int DefaultProfileServerSetting;
		public int DefaultSessionTimeout;
		public int DefaultMaxSessionsTrackedPerSite;
		public int LogReaderThreads;
		public int LogReaderTimeSlice;
		public ProcessPriorityClass Priority=ProcessPriorityClass.Normal;
		public int WorkerRowsBeforeSleep;
		public int WorkerSleepTime;
		public int SiteTuningThreads;
		public int DebugLevel;
		public int CompressionLevel;
		public int SleepMinutesBetweenImportLoops;
		/// <summary>
		/// The time of day (the date part is not used) from which imports run, and until which.
		/// </summary>
		public DateTime ProcessingTimeMin;
		public DateTime ProcessingTimeMax;
	}
}
