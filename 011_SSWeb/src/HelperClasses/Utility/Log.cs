using System;
using System.IO;
using System.Collections;

using EvbeDex.Common.ExtensionMethods;
using EvbeDex.Web;

namespace SSWeb.HelperClasses.Utility
{
    /// <summary>
	/// Logs debugging and normal information to files in
	/// App_Data\\Logs
	/// </summary>
    public static class Log
    {
		/// <summary>
		/// All debugging
		/// </summary>
		public const Int32 LogLevelDebugging = -10;
		/// <summary>
		/// Extremely verbose, but not too expensive for performance
		/// </summary>
		public const Int32 LogLevelDebuggingFull = -100;
		/// <summary>
		/// Used for email reports
		/// </summary>
		public const string LogEmailReportsDetailed = "EmailReports_detailed.log";
		/// <summary>
		/// Used for debug outputs
		/// </summary>
        private const string LogDebug = "DebugLog.log";

		private static Boolean DoDebugLogging = true;
		/// <summary>
		/// 20971520 bytes == 20 megs
		/// </summary>
		private const int MaxLogSize = 20971520;

        /// <summary>
        /// Dumps the debugging information to our little file
        /// </summary>
        /// <param name="logText"></param>
        public static void LogDebugInfo(String logText)
        {
			if (!DoDebugLogging) { return; }

			String SessionID;
			try
			{
				// Get session ID from session, for printing
				SessionID = System.Web.HttpContext.Current.Session.SessionID;
			}
			catch
			{
				// Without a current session (background threads, no HttpContext) debug lines are
				// silently dropped rather than logged.
				return;
			}

			string strLine = string.Format("[{0}] {1}", SessionID, logText);

			Trace(strLine, LogDebug, 100);
        }
        /// <summary>
        /// Dumps the debugging information to our little file
        /// </summary>
        /// <param name="ex"></param>
        public static void LogDebugInfo_Exception(System.Exception ex)
        {
			if (!DoDebugLogging) { return; }
			String SessionID;
			try
			{
				// Get session ID from session, for printing
				SessionID = System.Web.HttpContext.Current.Session.SessionID;
			}
			catch 
			{
				// Same as above: exceptions outside a request with a session are not written here.
				return;
			}
			string logText = string.Format("Error: {0}\r\nStack Trace: {1}", ex.Message, ex.StackTrace);
			string strLine = string.Format("[{0}] {1}", SessionID, logText);

			Trace(strLine, LogDebug, 100);
        }

		#region "Trace code"
        private static readonly object TraceSyncer = new object();

        // Log file, Line number
        private static readonly Hashtable Lines = new Hashtable();

        /// <summary>
        /// This function merely allows for writing concurrent output to this log file
        /// </summary>
        /// <param name="text"></param>
        public static void Trace(string text, string logFileName, int debugLevel = 1)
        {
			// Messages below the configured level are dropped; debug writes pass 100 and
			// exceptions 99, so they survive higher thresholds than the default 1.
			if (debugLevel < XmlAppSettings.LoggingLevel) return;

			// Path
			string path = Path.Combine(WebPath.PhysicalAppPath, "App_Data", "Logs", logFileName);

			// Every I/O failure is swallowed, so logging can never throw into the caller.
			try
			{
				// Multithreading/multi-instance provisions
				using (TraceSyncer.FullLock())
				{
					// Gets the line number
					object lineObj = Lines[logFileName] ?? -1;

					// Counters live only in memory and restart at -1 after an app restart, so each
					// file is checked again on its first write.
					int i = Convert.ToInt32(lineObj);

					// checks if the file size is too large
					i++;
					Lines[logFileName] = i;
					// The size check runs only on every 1000th write per file name, so a log can
					// grow past 20 MB between checks; the first write of each name counts as line
					// 0 and is checked.
					if (i % 1000 == 0)
					{
						try
						{
							// If the file exists
							if (File.Exists(path))
							{
								// When copying to the .bak file fails, the log is still deleted,
								// so that content is lost.
								FileInfo fInfo = new FileInfo(path);

								// If > 20 megs
								if (fInfo.Length > MaxLogSize)
								{
									// Rename it to a backup and create a new one
									try
									{
										// Create a ".bak" file
										fInfo.CopyTo(path + ".bak", true);
									}
									catch
									{
										// do nothing
									}
									// Delete old
									fInfo.Delete();
								}
							}
						}
						catch
						{
						}
					}

					using (StreamWriter sw = new StreamWriter(path, true))
					{
						// Timestamps use the server's local time in the format Admin/frmViewLogs reads.
						sw.Write(string.Format("[{0}] {1}\r\n", DateTime.Now.ToString("M/d/yyyy h:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture), text));
						sw.Close();
					}
				}
			}
			catch
			{
			}
        }

        /// <summary>
        /// Writes to a generic ssLog.Log file
        /// </summary>
        /// <param name="text"></param>
        public static void Trace(string text)
        {
			// Text already gets a line break in the shared writer, so lines here end with a blank
			// line.
			Trace(text + "\r\n", "SSLog.log");
        }

		/// <summary>
		/// Writes exceptions out to a ssExceptions.Log file
		/// </summary>
		/// <param name="ex"></param>
		public static void Trace(Exception ex)
		{
			// Level 99 sits just below the debug level 100.
			Trace("*** " + ex, "SSExceptions.Log", 99);
		}
		#endregion
    }
}
