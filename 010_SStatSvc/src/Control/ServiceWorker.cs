/*
 * Runs the background import service. A lifetime thread loads the server settings, watches
 * ServerSettings.xml and registers the remoting services. It then starts the FTP, tuning and task
 * threads and loops once a second, queueing one batch of per-site tasks whenever the queue is
 * empty, the wait has passed and the processing time frame allows. The site list lives in the
 * static AllSiteSettings array, which is read from and rewritten to SiteList.dat under
 * AllSiteSettingsLocker; the public static methods replace, merge, delete or retag sites and
 * rewrite the file after each change. A change to the settings file stops the lifetime thread and
 * starts a new one. The class also answers select queries on three virtual tables built from the
 * site list, the import history and an FTP connection test.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Tcp;
using System.Threading;
using EvbeDex.Common.Geographics;
using RalveLia.Config;
using RalveLia.Data;
using RalveLia.Config.Remoting.Interfaces; using RalveLia.Config.Remoting.POCO;
using SStatSvc.Communication;
using SStatSvc.Config;
using SStatSvc.LogFiles;
using SStatSvc.SQL;
using SStatSvc.Utility;

namespace SStatSvc.Control
{
	/// <summary>
	/// Worker thread for importing log files into the SSAT
	/// </summary>
	public class ServiceWorker : QueryTable
	{
		/// <summary>
		/// Shared lock for every read or replacement of AllSiteSettings; the array is swapped for a
		/// new one when sites are added or removed, so readers take this lock instead of keeping an
		/// old reference.
		/// </summary>
		public static object AllSiteSettingsLocker = "AllSiteSettingsLocker";
		public static SiteSettings[] AllSiteSettings = new SiteSettings[0];
		public static TaskManager tasks = new TaskManager();
		public static bool RemotingStarted = false;
		public static bool StartedLoadingUserAgentFile = false;
		public static FileSystemWatcher ServerSettingsFSW = null;

		protected static TcpChannel RemotingChannelTcp = null;
		protected static object ChannelLocker = "ChannelLocker";
		/// <summary>
		/// Case-insensitive, so directory paths that differ only in letter case share one lock
		/// object.
		/// </summary>
		private static Hashtable htDirLocker = CollectionsUtil.CreateCaseInsensitiveHashtable();
		/// <summary>
		/// Built on first use by LoadMap and null until HandlesTable is first called.
		/// </summary>
		private static Hashtable TableMap = null;
		/// <summary>
		/// Checked by the lifetime loop each second; raised by StopService and at the start of each
		/// lifetime function.
		/// </summary>
		private static bool StopSignal = false;
		private static Thread ServiceLifetimeThread = null;
		protected static object LifetimeThreadLocker = "LifetimeThreadLocker";
		private static object lifetimeLocker = "LifetimeLocker";
		/// <summary>
		/// Static so it survives restarts: the paused warning goes out once per paused period, not
		/// on every restart.
		/// </summary>
		private static bool sentGatherOffEmail = false;

		/// <summary>
		/// Hands out one lock object per directory, and the first spelling seen is stored as that
		/// object: after a call with C:\Logs, a call with c:\logs returns the same C:\Logs string,
		/// so both callers lock on it.
		/// </summary>
		public static object GetDirectoryLocker(string dir)
		{
			lock (htDirLocker)
			{
				object mylocker = htDirLocker[dir];
				if (mylocker == null)
				{
					mylocker = dir;
					htDirLocker[dir] = mylocker;
				}
				return mylocker;
			}
		}
	
		public static void ServiceLifetimeFunction()
		{
			Log.TraceBC("ServiceWorker.ServiceLifetimeFunction");
			// Raising the signal before waiting on lifetimeLocker makes an earlier lifetime loop
			// that still holds the lock leave its loop and release it; the signal is lowered again
			// once this thread owns the lock.
			StopSignal = true;

			EvbeDex.Common.Geographics.Geo.FilePath = Constants.AssemblyDirectory;
			lock (lifetimeLocker)
			{
				ServerSettings.Settings.ClearErrorsSent();
				Log.Trace("-------------------------------------------------------------");
				Log.Trace(">>>>>>>>>>>>>> Service State: STARTING                       ");
				Log.Trace("-------------------------------------------------------------");
				StopSignal = false;

				try
				{
					// Any exception here skips the remaining startup steps; it is logged, and the
					// loop below still runs.
					ServerSettings.AssertLoaded();
					// Only LastWrite changes to ServerSettings.xml in the assembly directory raise
					// events, and each event restarts the service.
					ServerSettingsFSW = new FileSystemWatcher(Constants.AssemblyDirectory, "ServerSettings.xml");
					ServerSettingsFSW.IncludeSubdirectories = false;
					ServerSettingsFSW.NotifyFilter = NotifyFilters.LastWrite;
					ServerSettingsFSW.Changed += new FileSystemEventHandler(ServerSettingsFSW_EventHandler);
					ServerSettingsFSW.EnableRaisingEvents = true;

					if (ServerSettings.Settings.GatherPaused != 0 && !sentGatherOffEmail)
					{
						ServerSettings.Settings.SendErrorEmail("WARNING: Server paused", "A RalveLia server has been administratively paused.  Please refer to the Service Status page in the Web Interface for more details.  Server paused: " + Constants.MachineName + ".");
						sentGatherOffEmail = true;
					}
					else if(ServerSettings.Settings.GatherPaused == 0)
						sentGatherOffEmail = false;

					StartRemoting();
					ReadAllSiteSettings();
					if (!StartedLoadingUserAgentFile)
					{
						new Thread(LoadUserAgentFile) { IsBackground = true, Name = "UserAgent_Load_Thread" }.Start();
						StartedLoadingUserAgentFile = true;
					}
					// The time slice setting is multiplied by 60 to give seconds: a value of 5
					// gives a 300 second slot.
					TaskManager.MaxCurrentThreads = ServerSettings.Settings.LogReaderThreads;
					TaskManager.Priority = ServerSettings.Settings.WorkerThreadPriority;
					TaskManager.MaxTimeSlotInSeconds = ServerSettings.Settings.LogReaderTimeSlice * 60;
					FtpDownloadThread.Start();
					SiteTuningThread.Start();
					tasks.StartProcessing();
				}
				catch (Exception err)
				{
					Log.Trace(err);
					EventLog.WriteEntry("SSCollect", err.ToString());

				}
				Log.Trace(">>>>>>>>>>>>>> Service State: STARTED");
				SSCollect.Started = true;

				// doneLastCheck true means the loop is waiting to queue a new batch; false means a
				// batch was queued and the loop waits for the queue to drain. Example: with
				// SleepMinutesBetweenImportLoops of 15, a batch that drains at 10:00 allows the
				// next one no earlier than 10:15, and only inside the processing time frame.
				DateTime nextAssignTaskTime = DateTime.Now;
				bool doneLastCheck = true;

				while (!StopSignal)
				{
					Thread.Sleep(1000);
					if (doneLastCheck) // check if tasks need added
					{
						if (tasks.Count == 0 && nextAssignTaskTime < DateTime.Now && ServerSettings.Settings.InProcessingTimeFrame(DateTime.Now))
						{
							Log.Trace("Assigning tasks...");
							AssignTasks();
							doneLastCheck = false;
						}
					}
					else if(tasks.Count == 0) // check for times to reload sites, or we're done with last batch and need set up another check
					{
						nextAssignTaskTime = DateTime.Now.AddMinutes(ServerSettings.Settings.SleepMinutesBetweenImportLoops);
						doneLastCheck = true;
					}
				} // main loop

				Log.Trace("<<<<<<<<<<<<<< Service State: STOPPING");
				// Watching of the settings file stops first so no restart fires mid-stop; then the
				// helper threads and tasks stop, and the site list is saved last.
				try
				{
					if (ServerSettingsFSW != null)
					{
						ServerSettingsFSW.EnableRaisingEvents = false;
						ServerSettingsFSW = null;
					}
					FtpDownloadThread.Stop();
					SiteTuningThread.Stop();
					if (tasks != null)
						tasks.StopProcessing();
					StopRemoting();
					WriteAllSiteSettings();
				}
				catch (Exception err)
				{
					Log.Trace(err);
					EventLog.WriteEntry("SSCollect", err.ToString());
				}
				Log.Trace("-------------------------------------------------------------");
				Log.Trace("<<<<<<<<<<<<<< Service State: STOPPED                        ");
				Log.Trace("-------------------------------------------------------------");
			}
		}
	
		/// <summary>
		/// Each call starts a new lifetime thread; any earlier one gives way through the signal
		/// raised at the top of ServiceLifetimeFunction.
		/// </summary>
		public static void StartService()
		{
			SSCollect.Started = false;
			Log.TraceBC("ServiceWorker.StartService");
			try
			{
				lock(LifetimeThreadLocker)
				{
					ServiceLifetimeThread = new Thread(ServiceLifetimeFunction);
					ServiceLifetimeThread.Name = "ServiceLifetimeThread";
					ServiceLifetimeThread.Start();
				}
			} 
			catch (Exception err)
			{
				Log.Trace(err);
				EventLog.WriteEntry("SSCollect", err.ToString());
			}
		}

		/// <summary>
		/// Blocks until the lifetime thread has run its shutdown steps, checking once a second.
		/// </summary>
		public static void StopService()
		{
			Log.TraceBC("ServiceWorker.StopService");
			try
			{
				StopSignal = true;
				lock (LifetimeThreadLocker)
				{
					// A thread still starting clears the signal once: give it again until the thread ends.
					while (ServiceLifetimeThread != null && !ServiceLifetimeThread.Join(1000))
						StopSignal = true;
					ServiceLifetimeThread = null;
				}
			}
			catch (Exception err)
			{
				Log.Trace(err);
				EventLog.WriteEntry("SSCollect", err.ToString());
			}
		}


		protected static void LoadMap()
		{
			TableMap = new Hashtable();
			TableMap.Add("site_status", "");
			TableMap.Add("site_import_history", "");
			TableMap.Add("testftpserver", "");
		}

		/// <summary>
		/// Only the first space-separated word counts, and matching is case-sensitive: "site_status
		/// s" is handled, "Site_Status" is not.
		/// </summary>
		public static bool HandlesTable(string tableName)
		{
			if (TableMap == null)
				LoadMap();

			return (TableMap.ContainsKey(tableName.Split(' ')[0]));

		}

		public static void LoadUserAgentFile()
		{
			MasterUserAgentList.instance.Load();
		}

		public static void ServerSettingsFSW_EventHandler(object sender, FileSystemEventArgs e)
		{
			BeginRestart();
		}

		public static void BeginRestart()
		{
			// The restart runs on its own thread so the watcher callback returns without waiting
			// for StopService to join the lifetime thread.
			Thread restart = new Thread(RestartService);
			restart.Start();
		}

		private static void RestartService()
		{
			// Waits half a second, then stops the current lifetime thread fully before a new one
			// is started.
			Thread.Sleep(500);
			StopService();
			StartService();
		}

		public static void StartRemoting()
		{
			lock (ChannelLocker)
			{
				// The TCP channel is created and registered once per process; later calls, such as
				// after a restart, reuse it.
				if (RemotingChannelTcp == null)
				{
					IDictionary dic = new ListDictionary();
					dic.Add("name", string.Empty);
					dic.Add("port", 50003);
					dic.Add("rejectRemoteRequests", false);
					RemotingChannelTcp = new TcpChannel(dic,
						new BinaryClientFormatterSinkProvider(),
						new BinaryServerFormatterSinkProvider());
					ChannelServices.RegisterChannel(RemotingChannelTcp, false);
				}
			}

			try
			{
				// Each registration failure is swallowed so the remaining steps still run; in the
				// last block, a failure skips the registrations after it.
				RemotingConfiguration.RegisterWellKnownServiceType(typeof(SSQuery), "SSQuery", WellKnownObjectMode.Singleton);
			}
			catch (Exception err)
			{
				err.ToString();
			}
			try
			{
				RemotingConfiguration.RegisterWellKnownServiceType(typeof(SiteList), "SiteList", WellKnownObjectMode.Singleton);
			}
			catch (Exception err)
			{
				err.ToString();
			}
			try
			{
				RemotingConfiguration.RegisterWellKnownServiceType(typeof(CopyFile), "CopyFile", WellKnownObjectMode.Singleton);
				RemotingConfiguration.RegisterWellKnownServiceType(typeof(ServiceOperations), "ServiceOperations", WellKnownObjectMode.Singleton);
				RemotingConfiguration.RegisterWellKnownServiceType(typeof(SettingsController), "SettingsController", WellKnownObjectMode.Singleton);
			}
			catch (Exception err)
			{
				err.ToString();
			}


			RemotingStarted = true;
		}

		public static void StopRemoting()
		{
			// Only clears the flag and logs; the channel registered in StartRemoting stays in
			// place for the next start.
			if (RemotingStarted)
			{
				Log.Trace("Closing remoting channels", 10, "Information");
				RemotingStarted = false;
			}
		}

		public static void ReadAllSiteSettings()
		{
			lock (AllSiteSettingsLocker)
			{
				try
				{
					string filename = Path.Combine(Constants.AssemblyDirectory, "SiteList.dat");
					// With no SiteList.dat the service runs with an empty list until sites arrive
					// through SetAllSites or UpdateAllSites.
					if (!File.Exists(filename))
					{
						AllSiteSettings = new SiteSettings[0];
						Log.Trace("SiteList.dat file not present.  Service must wait for communication from MRS.");
						return;
					}

					ReadSiteListFile(filename);
				}
				catch (Exception err)
				{
					// A file that fails to parse also leaves an empty list, never a partial one.
					AllSiteSettings = new SiteSettings[0];
					Log.Trace(err);
				}
			}
		}

		private static void ReadSiteListFile(string filename)
		{
			StreamReader sr = null;
			ArrayList arr = new ArrayList();
			try
			{
				sr = new StreamReader(filename);
				string line;
				while ((line = sr.ReadLine()) != null)
				{
					SiteSettings settings = new SiteSettings();
					// Each line holds one site in the format written by WriteAllSiteSettings;
					// blank lines are passed to ParseExt like any other line.
					settings.ParseExt(line);

					arr.Add(settings);
				}
				// The array is replaced only after every line has parsed, so a failure leaves
				// AllSiteSettings unchanged here.
				AllSiteSettings = (SiteSettings[])arr.ToArray(typeof(SiteSettings));
			}
			finally
			{
				if (sr != null) sr.Close();
			}
		}

		public static void SetMoveStatus(int SiteID, string status, string moveStatus)
		{
			lock (AllSiteSettingsLocker)
			{
				foreach(SiteSettings ss in AllSiteSettings) 
				{
					if (ss.SiteID == SiteID)
					{
						// This next line is a method to end the move by calling SetMoveStatus
						// with status as "" and moveStatus as "OK".
						// Once a move is complete, the smarterlogpath should be correct, so
						// flag this item as deleted because the remote server has the master
						// configuration for the web-enabled server
						if (status == "" && moveStatus == "OK")
						{
							ss.CurrentAction = "";
							ss.MoveStatus = "OK";
							ss.Deleted = true;
						}
						else
						{
							// Status may contain an error message not to be confused with the status
							// found in SetSiteStatus
							ss.MoveStatus = moveStatus;
						}
						// SiteList.dat is rewritten only when a matching site is found; an unknown
						// SiteID changes nothing and writes nothing.
						StreamWriter sw = new StreamWriter(Path.Combine(Constants.AssemblyDirectory, @"SiteList.dat"), false);
						foreach (SiteSettings s in AllSiteSettings)
						{
							sw.WriteLine(s.ToString());
						}
						sw.Close();
					}
				}
			}
		}

		public static void SetSiteStatus(int SiteID, string status)
		{
			lock (AllSiteSettingsLocker)
			{
				foreach (SiteSettings ss in AllSiteSettings)
				{
					if (ss.SiteID == SiteID)
					{
						ss.CurrentAction = status;
						// Matching ignores case and surrounding spaces, so " Paused " gives
						// Paused; any other text, including an empty string, puts the site back to
						// InQueue.
						switch (ss.CurrentAction.Trim().ToLower())
						{
							case "moving":
								ss.Status = StatusType.Moving;
								break;
							case "reimporting":
								ss.Status = StatusType.ReImporting;
								break;
							case "reprocessing":
								ss.Status = StatusType.ReProcessing;
								break;
							case "reprocessing2":
								ss.Status = StatusType.ReProcessingStep2;
								break;
							case "paused":
								ss.Status = StatusType.Paused;
								break;
							case "disabled":
								ss.Status = StatusType.Disabled;
								break;
							default:
								ss.Status = StatusType.InQueue;
								break;
						}
					}
				}
			}
			
			// Runs even when no site matched, rewriting the file unchanged.
			WriteAllSiteSettings();
		}

		public static void WriteAllSiteSettings()
		{
			lock (AllSiteSettingsLocker)
			{
				// Overwrites the whole file with one ToString line per site, which
				// ReadSiteListFile parses back on the next start.
				StreamWriter sw = new StreamWriter(Path.Combine(Constants.AssemblyDirectory, @"SiteList.dat"), false);
				foreach (SiteSettings ss in AllSiteSettings)
				{
					sw.WriteLine(ss.ToString());
				}
				sw.Close();
			}
		}

		public static void AssignTasks()
		{
			lock (AllSiteSettingsLocker)
			{
				foreach (SiteSettings ss in AllSiteSettings)
				{

					// Paused and disabled sites get no task; moves, re-imports and both
					// reprocessing steps are force-inserted, and every other status queues a
					// normal gather task.
					switch (ss.Status)
					{
						case StatusType.Paused:
						case StatusType.Disabled:
							break;
						case StatusType.Moving:
							tasks.ForceInsertTask(new TaskThread_MoveSite(ss));
							break;
						case StatusType.ReImporting:
							tasks.ForceInsertTask(new TaskThread_ReImport(ss));
							break;
						case StatusType.ReProcessing:
							tasks.ForceInsertTask(new TaskThread_CalculateStats(ss, 1));
							break;
						case StatusType.ReProcessingStep2:
							tasks.ForceInsertTask(new TaskThread_CalculateStats(ss, 2));
							break;
						default:
							tasks.AddTask(new TaskThread_Gather(ss));
							break;
					}
				}
			}
		}

		public static void SetAllSites(SiteSettings[] ss)
		{
			Log.Trace("Service recieved full site update from MRS.  " + ss.Length + " sites received.");
			lock (AllSiteSettingsLocker)
			{
				// The caller's array becomes the live list as it is, replacing every existing
				// site.
				AllSiteSettings = ss;
			}
			WriteAllSiteSettings();
		}

		public static void UpdateAllSites(SiteSettings[] ss)
		{
			bool found = false;
			Log.Trace("Service recieved site update from MRS.  " + ss.Length + " sites received.");
			lock (AllSiteSettingsLocker)
			{
				foreach (SiteSettings siteFromMRS in ss) // all the ones we just got from mrs
				{
					found = false;
					// Sites are matched by SiteID; a match has its settings overwritten field by
					// field, so the existing object keeps its place in the array.
					foreach (SiteSettings mySite in AllSiteSettings) // all the ones we have now
					{
						if (mySite.SiteID == siteFromMRS.SiteID)
						{
							mySite.AccuracyThreshold = siteFromMRS.AccuracyThreshold;
							mySite.CurrentAction = siteFromMRS.CurrentAction;
							mySite.Deleted = siteFromMRS.Deleted;
							mySite.DomainName = siteFromMRS.DomainName;
							mySite.ExtensionDocuments = siteFromMRS.ExtensionDocuments;
							mySite.ExtensionDownloads = siteFromMRS.ExtensionDownloads;
							mySite.ExtensionDynamicDownloads = siteFromMRS.ExtensionDynamicDownloads;
							mySite.ExtensionHackAttempt = siteFromMRS.ExtensionHackAttempt;
							mySite.ExtensionImages = siteFromMRS.ExtensionImages;
							mySite.ExtensionPages = siteFromMRS.ExtensionPages;
							mySite.IgnoreCase = siteFromMRS.IgnoreCase;
							mySite.LogFileExportPath = siteFromMRS.LogFileExportPath;
							mySite.LogFileExportPathURL = siteFromMRS.LogFileExportPathURL;
							mySite.LogFileFormat = siteFromMRS.LogFileFormat;
							mySite.IPExcludeList = siteFromMRS.IPExcludeList;
							mySite.LogFilePath = siteFromMRS.LogFilePath;
							mySite.LogFileWildcard = siteFromMRS.LogFileWildcard;
							mySite.LogMaxDays = siteFromMRS.LogMaxDays;
							mySite.MoveDestIP = siteFromMRS.MoveDestIP;
							mySite.MoveLogFilePath = siteFromMRS.MoveLogFilePath;
							mySite.MoveServerID = siteFromMRS.MoveServerID;
							mySite.MoveStatus = siteFromMRS.MoveStatus;
							mySite.MoveSmarterLogPath = siteFromMRS.MoveSmarterLogPath;
							mySite.ServerID = siteFromMRS.ServerID;
							mySite.SiteID = siteFromMRS.SiteID;
							mySite.SmarterLogMaxMegs = siteFromMRS.SmarterLogMaxMegs;
							mySite.SmarterLogMaxMonths = siteFromMRS.SmarterLogMaxMonths;
							mySite.SmarterLogPath = siteFromMRS.SmarterLogPath;
							mySite.Status = siteFromMRS.Status;
							mySite.TimezoneIndex = siteFromMRS.TimezoneIndex;
							mySite.RandomQuerystrings = siteFromMRS.RandomQuerystrings;

							mySite.DirectoryExcludeList = siteFromMRS.DirectoryExcludeList;
							mySite.HostHeaderExcludeList = siteFromMRS.HostHeaderExcludeList;

							// FTP settings are copied into the existing object instead of
							// replacing the reference.
							siteFromMRS.FtpSettings.CopyTo(mySite.FtpSettings);

							mySite.FileExcludeList = siteFromMRS.FileExcludeList;

							found = true;
							break;
						}
					}
					if (!found)
					{
						// site not found in our list!  We need to add it
						lock (AllSiteSettingsLocker)
						{
							// A site not yet known is appended by building a new, longer array.
							ArrayList aTemp = new ArrayList(AllSiteSettings);
							aTemp.Add(siteFromMRS);
							AllSiteSettings = (SiteSettings[])aTemp.ToArray(typeof(SiteSettings));
						}

					}
				}
			}
			WriteAllSiteSettings();

			// Tasks are assigned at once instead of waiting for the main loop's next check.
			AssignTasks();
		}

		public static void DeleteSite(int SiteID, bool DeleteFiles)
		{
			string smlPath = "";
			string ftpPath = "";
			lock (AllSiteSettingsLocker)
			{
				// The list is rebuilt without the matching site; its log and FTP directories are
				// captured first so they can be removed after the lock is released.
				ArrayList aTemp = new ArrayList(AllSiteSettings.Length);
				for (int i = 0; i < AllSiteSettings.Length; i++)
				{
					if (AllSiteSettings[i].SiteID == SiteID)
					{
						AllSiteSettings[i].Deleted = true;
						smlPath = AllSiteSettings[i].FullSmarterLogPath;
						ftpPath = AllSiteSettings[i].GetFtpDirectory();
					}
					else
						aTemp.Add(AllSiteSettings[i]);
				}
				AllSiteSettings = (SiteSettings[])aTemp.ToArray(typeof(SiteSettings));
			}

			// Running work for the site is stopped before the file is rewritten and its
			// directories are deleted.
			tasks.StopProcessingSite(SiteID);
			
			// write the new sites out
			WriteAllSiteSettings();

			// Delete the site logs
			if (smlPath.Length > 0)
			{
				// Deletion happens only when requested and a path was found; an empty path,
				// meaning no site matched, skips it, and any error during the recursive delete is
				// ignored.
				if (DeleteFiles)
				{
					try
					{
						Directory.Delete(smlPath, true);
					}
					catch (Exception) { }
				}
			}
			if (ftpPath.Length > 0)
			{
				if (DeleteFiles)
				{
					try
					{
						Directory.Delete(ftpPath, true);
					}
					catch (Exception) { }
				}
			}	

		}




		protected override QueryDataReturn InternalExecuteSelectQuery(SQLSelectQuery qi, QueryTask task)
		{
			DataTable dt = null;
			DataRow dr;
			// Serves the three tables listed in LoadMap; the result then goes through
			// FilterResults for the query's where and order-by clauses.
			switch (qi.fromClause.ToLower())
			{
				case "site_status":
					dt = new DataTable("results");
					dt.Columns.Add("SiteID", typeof(System.Int32));
					dt.Columns.Add("FriendlyName", typeof(System.String));
					dt.Columns.Add("Status", typeof(System.String));
					lock (AllSiteSettingsLocker)
					{
						foreach (SiteSettings ss in AllSiteSettings)
						{
							dr = dt.NewRow();
							dr["SiteID"] = ss.SiteID;
							dr["FriendlyName"] = ss.DomainName;
							dr["Status"] = ss.Status.ToString();
							dt.Rows.Add(dr);
						}
					}
					break;

				case "site_import_history":
					{
						// The first parameter is the site ID as text; Int32.Parse throws if it is
						// not a number.
						string sSiteid = (string)qi.paramValues[0];
						dt = new DataTable("results");
						dt.Columns.Add("Filename", typeof(System.String));
						dt.Columns.Add("LastTimeStamp", typeof(System.Int64));
						dt.Columns.Add("LastTimeStampHolder", typeof(System.Int64));
						dt.Columns.Add("RowsProcessed", typeof(System.Int64));
						dt.Columns.Add("RowsSkipped", typeof(System.Int64));
						dt.Columns.Add("RowsParsed", typeof(System.Int64));

						// Timestamps earlier than year 2 count as never set: such rows get 0 and
						// the current time as the placeholder.
						DateTime minAcceptableTimestamp = DateTime.MinValue.AddYears(1);

						DateTime now = DateTime.Now;
						long placeholderTimestamp = now.ToFileTimeUtc();
						lock (AllSiteSettingsLocker)
						{
							int siteid = Int32.Parse(sSiteid);
							// Progress for the file the site is importing right now comes from
							// TaskManager, keyed by site ID, and may be null.
							string currentFile = (string)TaskManager.CurrentFile[siteid];
							string currentSkipped = (string)TaskManager.CurrentRowsSkipped[siteid];
							string currentParsed = (string)TaskManager.CurrentRowsParsed[siteid];

							bool found = true;

							foreach (SiteSettings ss in AllSiteSettings)
							{
								if (ss.SiteID.ToString() == sSiteid)
								{
									SiteHistory history = new SiteHistory(ss.SiteID, ss.FullSmarterLogPath, false);
									history.Load();

									foreach (SiteHistoryEntry she in history.Entries.Values)
									{
										dr = dt.NewRow();
										dr["Filename"] = she.FileName;
										if (she.LastTimeStamp < minAcceptableTimestamp)
										{
											dr["LastTimeStamp"] = 0;
											dr["LastTimeStampHolder"] = placeholderTimestamp;
										}
										else
										{
											dr["LastTimeStampHolder"] = she.LastTimeStamp.ToFileTimeUtc();
											dr["LastTimeStamp"] = she.LastTimeStamp.ToFileTimeUtc();
										}
										// The file in progress shows live counts, with skipped
										// plus parsed as processed: 120 skipped and 880 parsed
										// give 1000. found is cleared so the extra row below is
										// not added.
										if (she.FileName == currentFile)
										{
											found = false;

											dr["RowsProcessed"] = DataHelper.SafeInt(currentSkipped) + DataHelper.SafeInt(currentParsed);
											dr["RowsSkipped"] = DataHelper.SafeInt(currentSkipped);
											dr["RowsParsed"] = DataHelper.SafeInt(currentParsed);
										}
										else
										{
											dr["RowsProcessed"] = she.LinesProcessed;
											dr["RowsSkipped"] = she.LinesSkipped;
											dr["RowsParsed"] = she.LinesParsed;
										}
										dt.Rows.Add(dr);
									}
									break;
								}

								

							}

							// found still true means the current file has no history entry yet, so
							// a row for it goes to the top when all three progress values are
							// present.
							if (found)
							{
								if (currentFile != null && currentParsed != null && currentSkipped != null &&
									currentFile.Length > 0 && currentParsed.Length > 0 && currentSkipped.Length > 0)
								{
									dr = dt.NewRow();
									dr["Filename"] = currentFile;
									dr["LastTimeStamp"] = 0;
									dr["LastTimeStampHolder"] = placeholderTimestamp;
									dr["RowsProcessed"] = DataHelper.SafeInt(currentSkipped) + DataHelper.SafeInt(currentParsed);
									dr["RowsSkipped"] = DataHelper.SafeInt(currentSkipped);
									dr["RowsParsed"] = DataHelper.SafeInt(currentParsed);
									dt.Rows.InsertAt(dr, 0);
								}
							}
						}
						}
						break;
				case "testftpserver":
						FtpSettingsClass test = new FtpSettingsClass();
						dt = new DataTable("results");
						dt.Columns.Add("Success", typeof(System.Boolean));
						dt.Columns.Add("Message", typeof(System.String));
						test.Server = (string) (qi.paramValues[0]);
						// Server, port and connect type come from paramValues; directory, username
						// and password come from paramValuesRaw.
						test.Port = Int32.Parse((string)qi.paramValues[1]);
						test.Directory = (string) (qi.paramValuesRaw[2]);
						test.Username = (string) qi.paramValuesRaw[3];
						test.Password = (string) qi.paramValuesRaw[4];
						string connectType = (string) qi.paramValues[5];

						string result = FtpDownloadThread.TestFtpServer(test, connectType);
						dr = dt.NewRow();
						// The result starts with a two-letter code: "OK Connected" gives Success
						// true and Message "Connected".
						dr["Success"] = (result.Substring(0,2) == "OK");
						dr["Message"] = result.Substring(3).Trim();
						dt.Rows.Add(dr);
						break;
			}
			return FilterResults(dt, qi.whereClause, qi.orderByClause);
		}

	}
}
