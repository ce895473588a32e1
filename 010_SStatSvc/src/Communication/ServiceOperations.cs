/*
 * A remote object that answers administration calls by reading and changing shared service state:
 * ServerSettings, the ServiceWorker site list, TaskManager counters and operation tables, and the
 * exports held in ServerSettings.ExportsRunning. Site lookups go through FindSite under
 * AllSiteSettingsLocker. Several calls run queries through the service's own SQL layer
 * (SQLQuery.Parse and QueryTable) against its built-in table functions. A log export is started to
 * get a ticket, polled with GetExportStatus, and fetched by file name once it is done.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using ICSharpCode.SharpZipLib.Zip;
using RalveLia.Config.FileManagement;
using RalveLia.Config.Remoting.Interfaces;
using RalveLia.Config.Remoting.POCO;
using SStatSvc.Config;
using SStatSvc.Control;
using SStatSvc.SQL;
using SStatSvc.Utility;

namespace SStatSvc.Communication
{
	/// <summary>
	/// Remoting entry point for the service's state, settings, site files and log exports, on the
	/// same machinery as the admin tables (server_memory_usage, config_server, site_current_action,
	/// valid_dates, move_*, check_*, export_log*).
	/// </summary>
	public class ServiceOperations : MarshalByRefObject, IServiceOperations
	{
		/// <summary>
		/// Loads the settings before reading the key. The comparison ignores case, and an empty
		/// configured key matches any authString.
		/// </summary>
		private static bool KeyMatches(string authString)
		{
			ServerSettings.AssertLoaded();
			return ServerSettings.Settings.ServiceKey == "" || string.Compare(authString, ServerSettings.Settings.ServiceKey, true) == 0;
		}

		/// <summary>
		/// A linear search under the lock. It returns null for an unknown id, and callers use the
		/// returned object after the lock is released.
		/// </summary>
		private static SiteSettings FindSite(int siteId)
		{
			lock (ServiceWorker.AllSiteSettingsLocker)
			{
				foreach (SiteSettings ss in ServiceWorker.AllSiteSettings)
					if (ss.SiteID == siteId)
						return ss;
			}
			return null;
		}

		public ServerMetrics GetServerMetrics(string authString)
		{
			ServerMetrics metrics = new ServerMetrics();
			metrics.MemoryUsageLow = TaskManager.MemoryUsageLow;
			metrics.MemoryUsageHigh = TaskManager.MemoryUsageHigh;
			metrics.MemoryUsageCurrent = TaskManager.MemoryUsageCurrent;
			metrics.MemoryHighSiteID = TaskManager.MemoryHighSiteID;
			metrics.MemoryHighSiteName = TaskManager.MemoryHighSiteName;
			metrics.RunningQueries = TaskManager.RunningQueries;
			// The key match is only reported as a flag here. KeyMatches also asserts the settings
			// are loaded before GatherPaused is read on the next line.
			metrics.MrsAuthorizationCodeOk = KeyMatches(authString);
			// A nonzero GatherPaused counts as paused.
			metrics.GatherPaused = ServerSettings.Settings.GatherPaused != 0;
			metrics.ServiceVersion = Constants.AssemblyVersion;
			return metrics;
		}

		public ServiceConfigurationInfo GetServiceConfigurationInfo()
		{
			ServerSettings.AssertLoaded();
			ServerSettings s = ServerSettings.Settings;
			ServiceConfigurationInfo info = new ServiceConfigurationInfo();
			info.DefaultSessionTimeout = s.DefaultSessionTimeout;
			info.DefaultMaxSessionsTrackedPerSite = s.DefaultMaxSessionsTrackedPerSite;
			info.LogReaderThreads = s.LogReaderThreads;
			info.LogReaderTimeSlice = s.LogReaderTimeSlice;
			info.Priority = s.Priority;
			info.WorkerRowsBeforeSleep = s.WorkerRowsBeforeSleep;
			info.WorkerSleepTime = s.WorkerSleepTime;
			info.DebugLevel = s.DebugLevel;
			info.CompressionLevel = s.CompressionLevel;
			info.SleepMinutesBetweenImportLoops = s.SleepMinutesBetweenImportLoops;
			info.ProcessingTimeMin = s.ProcessingTimeMin;
			info.ProcessingTimeMax = s.ProcessingTimeMax;
			return info;
		}

		public void SetServiceConfigurationInfo(ServiceConfigurationInfo info)
		{
			SetServiceConfigurationInfo(info, null);
		}

		/// <summary>
		/// Sets the settings named in updatedFields (all when null) and saves ServerSettings.xml,
		/// which restarts the service's work with them.
		/// </summary>
		public void SetServiceConfigurationInfo(ServiceConfigurationInfo info, List<string> updatedFields)
		{
			ServerSettings.AssertLoaded();
			ServerSettings s = ServerSettings.Settings;
			// A null list updates every field; otherwise only the names in the list are updated,
			// matched exactly, so ["Priority"] changes only Priority.
			Predicate<string> set = delegate(string field) { return updatedFields == null || updatedFields.Contains(field); };
			if (set("DefaultSessionTimeout")) s.DefaultSessionTimeout = info.DefaultSessionTimeout;
			if (set("DefaultMaxSessionsTrackedPerSite")) s.DefaultMaxSessionsTrackedPerSite = info.DefaultMaxSessionsTrackedPerSite;
			if (set("LogReaderThreads")) s.LogReaderThreads = info.LogReaderThreads;
			if (set("LogReaderTimeSlice")) s.LogReaderTimeSlice = info.LogReaderTimeSlice;
			if (set("Priority")) s.Priority = info.Priority;
			if (set("WorkerRowsBeforeSleep")) s.WorkerRowsBeforeSleep = info.WorkerRowsBeforeSleep;
			if (set("WorkerSleepTime")) s.WorkerSleepTime = info.WorkerSleepTime;
			if (set("DebugLevel")) s.DebugLevel = info.DebugLevel;
			if (set("CompressionLevel")) s.CompressionLevel = info.CompressionLevel;
			if (set("SleepMinutesBetweenImportLoops")) s.SleepMinutesBetweenImportLoops = info.SleepMinutesBetweenImportLoops;
			// Only the time of day is kept, placed on a fixed date, so 22:30 on any day is stored
			// as 22:30 on that same date.
			if (set("ProcessingTimeMin")) s.ProcessingTimeMin = new DateTime(2000, 1, 1).Add(info.ProcessingTimeMin.TimeOfDay);
			if (set("ProcessingTimeMax")) s.ProcessingTimeMax = new DateTime(2000, 1, 1).Add(info.ProcessingTimeMax.TimeOfDay);
			// The new log level takes effect at once, before the save.
			Log.DebugLevelToLogToFile = s.DebugLevel;
			s.Save();
		}

		public ServiceCurrentActionInfo GetCurrentActionInfoForSite(int siteId)
		{
			ServiceCurrentActionInfo info = new ServiceCurrentActionInfo();
			info.SiteID = siteId;
			// Convert.ToString turns a null entry into an empty string.
			info.CurrentAction = Convert.ToString(TaskManager.CurrentOperation[siteId]);
			info.CurrentActionData = Convert.ToString(TaskManager.CurrentOperationData[siteId]);
			info.Errors = LastErrorLog.GetErrors(siteId);
			return info;
		}

		public List<ServiceCurrentActionInfo> GetCurrentActionInfoForSites(int[] siteIds)
		{
			List<ServiceCurrentActionInfo> list = new List<ServiceCurrentActionInfo>();
			foreach (int siteId in siteIds)
				list.Add(GetCurrentActionInfoForSite(siteId));
			return list;
		}

		public List<ServiceCurrentActionInfo> GetCurrentActionInfo()
		{
			List<int> siteIds = new List<int>();
			// Every site with an entry in CurrentOperation is reported.
			foreach (object key in TaskManager.CurrentOperation.Keys)
				siteIds.Add((int)key);
			return GetCurrentActionInfoForSites(siteIds.ToArray());
		}

		public List<SiteStatusInfo> GetAllSiteStatuses()
		{
			List<SiteStatusInfo> list = new List<SiteStatusInfo>();
			lock (ServiceWorker.AllSiteSettingsLocker)
			{
				foreach (SiteSettings ss in ServiceWorker.AllSiteSettings)
					list.Add(new SiteStatusInfo { SiteID = ss.SiteID, Status = ss.Status.ToString() });
			}
			return list;
		}

		/// <summary>
		/// The days of the site's first and last request files (valid_dates); null ends when it has
		/// none or is busy reprocessing.
		/// </summary>
		public SiteDateRangeInfo GetDateRangeForSite(int siteId)
		{
			// An unknown site gives null rather than an empty range.
			if (FindSite(siteId) == null)
				return null;
			DataTable dt = QueryTable.ExecuteQuery(SQLQuery.Parse("select * from valid_dates(" + siteId + ")")).TableData;
			SiteDateRangeInfo info = new SiteDateRangeInfo();
			// Both values are file times from the first row. Zero or long.MaxValue means no date,
			// which leaves that end null.
			long start = Convert.ToInt64(dt.Rows[0]["DateStart"]), stop = Convert.ToInt64(dt.Rows[0]["DateStop"]);
			if (start != 0 && start != long.MaxValue)
				info.StartDate = DateTime.FromFileTimeUtc(start);
			if (stop != 0 && stop != long.MaxValue)
				info.EndDate = DateTime.FromFileTimeUtc(stop);
			return info;
		}

		public void DeleteSite(int siteId, bool deleteFiles)
		{
			ServiceWorker.DeleteSite(siteId, deleteFiles);
		}

		public long? GetSmarterLogFolderSize(int siteId)
		{
			SiteSettings ss = FindSite(siteId);
			// Null, rather than 0, signals an unknown site or a missing folder.
			if (ss == null || !Directory.Exists(ss.FullSmarterLogPath))
				return null;
			return FileHelper.GetDirectorySize(ss.FullSmarterLogPath);
		}

		public string CheckDestinationForMove(string smarterLogPath, long requiredBytes)
		{
			ulong freeSpace = 0;
			try
			{
				// When the free space cannot be read it stays 0, and the space check below is
				// skipped. For example, 5 GB free against 8 GB required returns the error.
				freeSpace = (ulong)new DriveInfo(Path.GetPathRoot(Path.GetFullPath(smarterLogPath))).AvailableFreeSpace;
			}
			catch (Exception ex)
			{
				Log.Trace(ex);
			}
			if (freeSpace != 0 && freeSpace < (ulong)requiredBytes)
				return "ERROR: Not enough free space on destination drive";
			DirectoryInfo di = new DirectoryInfo(smarterLogPath);
			// A missing or empty destination folder is accepted.
			if (di.Exists && (di.GetFiles("*").Length > 0 || di.GetDirectories("*").Length > 0))
				return "ERROR: Destination path already exists and has files";
			return "OK";
		}

		public void StartMoveProcess(int siteId, string destinationIp)
		{
			SiteSettings ss = FindSite(siteId);
			if (ss == null)
				return;
			// The status and destination are set before processing stops.
			ss.Status = StatusType.Moving;
			ss.MoveDestIP = destinationIp;
			ServiceWorker.tasks.StopProcessingSite(siteId);
		}

		public List<SiteCheckInfo> CheckSiteHistoryFile()
		{
			List<SiteCheckInfo> list = new List<SiteCheckInfo>();
			// Iterates a copy of the array, and each per-site call looks its site up again through
			// FindSite.
			foreach (SiteSettings ss in (SiteSettings[])ServiceWorker.AllSiteSettings.Clone())
				list.Add(CheckSiteHistoryFileForSite(ss.SiteID));
			return list;
		}

		/// <summary>
		/// IsOk when the site's history file is missing or reads; false for an unknown site.
		/// </summary>
		public SiteCheckInfo CheckSiteHistoryFileForSite(int siteId)
		{
			SiteCheckInfo info = new SiteCheckInfo { SiteID = siteId };
			SiteSettings ss = FindSite(siteId);
			// IsOk stays false for an unknown site.
			if (ss == null)
				return info;
			try
			{
				// Any exception from Load leaves IsOk false and is logged.
				new SiteHistory(siteId, ss.FullSmarterLogPath, false).Load();
				info.IsOk = true;
			}
			catch (Exception ex)
			{
				Log.Trace(ex);
			}
			return info;
		}

		public List<FileCheckInfo> CheckSiteZipFiles()
		{
			List<FileCheckInfo> list = new List<FileCheckInfo>();
			foreach (SiteSettings ss in (SiteSettings[])ServiceWorker.AllSiteSettings.Clone())
				list.AddRange(CheckSiteZipFilesForSite(ss.SiteID));
			return list;
		}

		/// <summary>
		/// The site's data files (*dat, in its folder and month folders) that do not open as zips.
		/// </summary>
		public List<FileCheckInfo> CheckSiteZipFilesForSite(int siteId)
		{
			List<FileCheckInfo> list = new List<FileCheckInfo>();
			SiteSettings ss = FindSite(siteId);
			if (ss == null || !Directory.Exists(ss.FullSmarterLogPath))
				return list;
			List<DirectoryInfo> dirs = new List<DirectoryInfo>();
			dirs.Add(new DirectoryInfo(ss.FullSmarterLogPath));
			// Only the top folder and its direct subfolders named four characters, a dash and two
			// characters are searched.
			dirs.AddRange(dirs[0].GetDirectories("????-??"));
			foreach (DirectoryInfo di in dirs)
			{
				// "*dat" matches any name ending in dat, with or without a dot.
				foreach (FileInfo fi in di.GetFiles("*dat"))
				{
					try
					{
						// Opening and closing the ZipFile is the test. ZipException is reported as
						// ZIPError, and any other exception with its message.
						new ZipFile(FileHelper.SafeOpenFile(fi.FullName, FileMode.Open, FileAccess.Read)).Close();
					}
					catch (ZipException)
					{
						list.Add(new FileCheckInfo { Filename = fi.FullName, Message = "ZIPError" });
					}
					catch (Exception e)
					{
						list.Add(new FileCheckInfo { Filename = fi.FullName, Message = "Exception: " + e.Message });
					}
				}
			}
			return list;
		}

		/// <summary>
		/// The folders and files (not hidden) in directory, where '?' stands for a space.
		/// </summary>
		public List<DirectoryFileInfo> GetFilesAndFolders(string authString, string directory)
		{
			if (!KeyMatches(authString))
				throw new Exception("MRS Not Authorized");
			List<DirectoryFileInfo> list = new List<DirectoryFileInfo>();
			// Every '?' becomes a space, so "C:\My?Logs" is read as "C:\My Logs".
			DirectoryInfo di = new DirectoryInfo(directory.Replace("?", " "));
			// Entries with the System or Hidden attribute, or names starting with a dot, are
			// skipped. Folders are listed before files.
			foreach (DirectoryInfo d in di.GetDirectories())
				if ((d.Attributes & (FileAttributes.System | FileAttributes.Hidden)) == 0 && !d.Name.StartsWith("."))
					list.Add(new DirectoryFileInfo { Name = d.Name, FullName = d.FullName, IsFolder = true });
			foreach (FileInfo f in di.GetFiles())
				if ((f.Attributes & (FileAttributes.System | FileAttributes.Hidden)) == 0 && !f.Name.StartsWith("."))
					list.Add(new DirectoryFileInfo { Name = f.Name, FullName = f.FullName, IsFolder = false });
			return list;
		}

		/// <summary>
		/// The IIS web sites of this machine (get_iis_site_info); throws where there is no IIS.
		/// </summary>
		public List<IisSiteInfo> GetIisSites(string authString)
		{
			// Doubling single quotes keeps the key inside the query's quoted string literal.
			DataTable dt = QueryTable.ExecuteQuery(SQLQuery.Parse("select * from get_iis_site_info('" + authString.Replace("'", "''") + "')")).TableData;
			List<IisSiteInfo> list = new List<IisSiteInfo>();
			foreach (DataRow dr in dt.Rows)
				list.Add(new IisSiteInfo { SiteName = dr["SiteID"].ToString(), SiteDescription = dr["SiteName"].ToString(), DefaultDocs = dr["DefaultDocs"].ToString(), LogPath = dr["LogPath"].ToString(), HostHeaders = dr["HostHeaders"].ToString() });
			return list;
		}

		public string ServerLogSearch(DateTime date, string searchText, string logType)
		{
			// DateTime.MinValue is passed as an empty string. Single quotes in the search text and
			// log type are doubled.
			DataTable dt = QueryTable.ExecuteQuery(SQLQuery.Parse(string.Format("select * from remote_log('{0}', '{1}', '{2}')",
				date == DateTime.MinValue ? "" : EvbeDex.Common.DateTimeHelper.ToString(date), searchText.Replace("'", "''"), logType.Replace("'", "''")))).TableData;
			// The whole result comes back as the first row's data column.
			return dt.Rows[0]["data"].ToString();
		}

		public string StartExportingLogs(int siteId, DateTime dateStart, DateTime dateEnd, LogFileExportFormat format)
		{
			LogExportThread let = new LogExportThread();
			// IIS maps to "iis", CommonLogCombined to "clf", and any other format to "w3c".
			let.BeginExport(siteId, dateStart, dateEnd, format == LogFileExportFormat.IIS ? "iis" : (format == LogFileExportFormat.CommonLogCombined ? "clf" : "w3c"));
			string ticket = Guid.NewGuid().ToString();
			// A fresh GUID keys the export, which is already running when the ticket is returned.
			ServerSettings.ExportsRunning[ticket] = let;
			return ticket;
		}

		public ExportActivityStatus GetExportStatus(string ticket)
		{
			// A null ticket is looked up as "". An unknown ticket is reported as done, with an
			// error status.
			LogExportThread let = (LogExportThread)ServerSettings.ExportsRunning[ticket ?? ""];
			if (let == null)
				return new ExportActivityStatus { Done = true, Status = "ERROR: Ticket not found.  Please try export again." };
			return new ExportActivityStatus { Done = let.IsDone(), Status = let.CheckStatus(), File = let.ZipFilename ?? "" };
		}

		public void AbortLogExport(string ticket)
		{
			LogExportThread let = (LogExportThread)ServerSettings.ExportsRunning[ticket ?? ""];
			// Only a running export is aborted; finished or unknown tickets are ignored.
			if (let != null && !let.IsDone())
				let.Abort();
		}

		/// <summary>
		/// The zip of a finished export, by its file name, read in chunks by the caller.
		/// </summary>
		public RemoteFileSender GetExportedLogsForSite(string fileName)
		{
			// Among finished exports whose zip still exists, the first whose ZipFilename matches
			// fileName wins. Otherwise the call throws FileNotFoundException.
			foreach (LogExportThread let in ServerSettings.ExportsRunning.Values)
				if (let.IsDone() && let.ZipFilename == fileName && File.Exists(let.ZipPath))
					return new RemoteFileSender(let.ZipPath);
			throw new FileNotFoundException("Export not found: " + fileName);
		}
	}
}
