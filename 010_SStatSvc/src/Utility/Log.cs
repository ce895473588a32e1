using System;
using System.Globalization;
using System.IO;
using System.Threading;

namespace SStatSvc.Utility
{
	/// <summary>
	/// The service's trace log: SSSvc.log (or the file named) beside the exe. A line is written when its
	/// level is at least -DebugLevelToLogToFile, so a higher debug level writes more; lines read as
	/// ":thread MM/dd/yyyy hh:mm:ss tt] message" (see ServerSettings.GetLogLineDate).
	/// </summary>
	public class Log
	{
		public delegate void LogEntryAddedDelegate(string message, int DebugLevel);
		public static event LogEntryAddedDelegate LogEntryAdded;

		public static int DebugLevelToLogToFile = 10;
		public static DateTime DateLastEntry = DateTime.MinValue;
		public static string StringLastEntry = "";
		public const string DefaultFile = "SSSvc.log";
		private static object logLocker = "LogLocker";

		public static void Trace(string message)
		{
			Trace(message, 0, "", 0, DefaultFile);
		}

		public static void Trace(string message, int level)
		{
			Trace(message, level, "", 0, DefaultFile);
		}

		public static void Trace(string message, int level, string category)
		{
			Trace(message, level, category, 0, DefaultFile);
		}

		public static void Trace(string message, int level, string category, int indent)
		{
			Trace(message, level, category, indent, DefaultFile);
		}

		public static void Trace(Exception ex)
		{
			Trace(ex.ToString(), 99, "Error", 0, DefaultFile);
		}

		public static void Trace(Exception ex, int level, string file)
		{
			Trace(ex.ToString(), level, "Error", 0, file);
		}

		/// <summary>
		/// A breadcrumb: the entry into a method, written only at high debug levels by default.
		/// </summary>
		public static void TraceBC(string message)
		{
			Trace(message, -99);
		}

		public static void TraceBC(string message, int level)
		{
			Trace(message, level);
		}

		public static void TraceBC(string message, int level, string category, int indent)
		{
			Trace(message, level, category, indent);
		}

		public static void Trace(string message, int level, string category, int indent, string file)
		{
			string text = new string('\t', Math.Max(indent, 0)) + (category.Length > 0 ? category + ": " : "") + message;
			LogEntryAddedDelegate added = LogEntryAdded;
			if (added != null)
				added(text, level);
			if (level < -DebugLevelToLogToFile)
				return;
			string line = string.Format(":{0} {1}] {2}", Thread.CurrentThread.ManagedThreadId,
				DateTime.Now.ToString("MM/dd/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture), text);
			try
			{
				lock (logLocker)
				{
					DateLastEntry = DateTime.Now;
					StringLastEntry = text;
					File.AppendAllText(Path.Combine(Constants.AssemblyDirectory, file), line + Environment.NewLine);
				}
			}
			catch (IOException) { }
			catch (UnauthorizedAccessException) { }
		}
	}
}
