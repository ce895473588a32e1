/*
 * Rebuilds a site's statistics from its stored request logs in two queued phases, each run under
 * the site's directory lock. Phase 1 deletes every .stat file in the month folders and the site
 * history file, then force-inserts a phase 2 task for the same site. Phase 2 walks each day from
 * the first month folder to the end of the last one. It reprocesses every day's requests file
 * whose last-write time differs from the time recorded in the history, and saves the history after
 * each such day. On covering the whole range it queues a gather task. The History and Log2 fields
 * are created in DoPhase2 and used by GetHistoryEntry and ReprocessFile, so those two are only
 * called from inside phase 2's loop.
 */
using System;
using System.Collections;
using System.IO;
using System.Threading;
using EvbeDex.Common;
using SStatSvc.Communication;
using SStatSvc.Config;
using SStatSvc.LogFiles;
using SStatSvc.LogFiles.Smarter;
using SStatSvc.LogFiles.Smarter.Lookups;
using SStatSvc.Stats;
using SStatSvc.Utility;
namespace SStatSvc.Control
{
	public class TaskThread_CalculateStats : TaskThread
	{
		/// <summary>
		/// Chooses which phase DoWork runs. It is set from the constructor argument, so one
		/// instance runs one phase only.
		/// </summary>
		private int CurrentPhase = 1;

		private const int PHASE_1 = 1;
		private const int PHASE_2 = 2;

		/// <summary>
		/// Created and loaded in DoPhase2 before any day is processed. GetHistoryEntry reads it,
		/// and it is saved after each reprocessed day.
		/// </summary>
		private SiteHistory History;
		/// <summary>
		/// Opened log reader for the site. It is created in DoPhase2, reopened per day by
		/// ReprocessFile, and disposed in phase 2's finally.
		/// </summary>
		private SmarterLogFile Log2;

		public TaskThread_CalculateStats(SiteSettings CurrentAssignmentIn, int Phase)
		{
			CurrentPhase = Phase;
			TaskType=TaskTypes.Recalculate_Statistics;
			SiteID = CurrentAssignmentIn.SiteID;
			CurrentAssignment=CurrentAssignmentIn;
			ThreadName = "Recalculate" + Phase.ToString() + "_For_" + CurrentAssignmentIn.SiteID;
		}

		/// <summary>
		/// Any exception escaping either phase ends here and is logged. This includes the pause
		/// exception thrown before phase 2's inner try.
		/// </summary>
		protected override void DoWork()
		{
			try
			{
				if(CurrentPhase == PHASE_1)
					DoPhase1();
				else
					DoPhase2();
			}
			catch(Exception exc)
			{
				Log.Trace(exc);
			}
		}

		protected void DoPhase1()
		{
			bool boolLock = false;
			try
			{
				// Waits up to TIMETOWAITFORLOCKS for the site's directory lock. If another task
				// holds it, the method returns quietly and no phase 2 task is queued.
				if(!Monitor.TryEnter(ServiceWorker.GetDirectoryLocker(CurrentAssignment.FullSmarterLogPath),TIMETOWAITFORLOCKS))
					return;
				boolLock = true;
				TaskManager.CurrentOperation[CurrentAssignment.SiteID] = "REPROCESS1_CLEAN";
				// This exception has no catch in this method, so DoWork logs it. The finally still
				// releases the lock because boolLock is already true.
				if(ServerSettings.Settings.GatherPaused == -1)
					throw new Exception("Statistics actions have been paused through an automatic or administrative action.  Please refer to the logs files.");

					#region Phase1 - Erase stat files
					// The single catch wraps the whole loop. The first failed delete stops the
					// remaining deletes in this pass, but the phase still continues to the history
					// file and to queuing phase 2.
					try
					{
						string[] objDirectories = Directory.GetDirectories(CurrentAssignment.FullSmarterLogPath,"????-??");
						foreach(string objDirectory in objDirectories)
						{
							TaskManager.CurrentOperation[CurrentAssignment.SiteID] = "REPROCESS1_CLEANDIR";
							TaskManager.CurrentOperationData[CurrentAssignment.SiteID] = objDirectory;
							string[] objFiles = Directory.GetFiles(objDirectory,"*.stat");
							foreach(string objFile in objFiles)
								File.Delete(objFile);
						}
					}
					catch(Exception) { }

					// Only a missing directory is tolerated here. Any other failure propagates to
					// DoWork, and phase 2 is then never queued.
					try
					{
						SiteHistory history = new SiteHistory(CurrentAssignment.SiteID,CurrentAssignment.FullSmarterLogPath, true);
						File.Delete(history.MainFileName);
					}
					catch(DirectoryNotFoundException) { }
					#endregion

					CurrentPhase = PHASE_2;
					TaskManager.CurrentOperation[CurrentAssignment.SiteID] = "";
					TaskManager.CurrentOperationData[CurrentAssignment.SiteID] = "";
					// The phase 2 task is inserted while this method still holds the lock. Phase 2
					// takes the lock only after this finally has released it, because it waits in
					// its own TryEnter.
					ServiceWorker.SetSiteStatus(CurrentAssignment.SiteID,"reprocessing2");
					ServiceWorker.tasks.ForceInsertTask(new TaskThread_CalculateStats(CurrentAssignment,PHASE_2));
			}
			finally
			{
				if(boolLock)
					Monitor.Exit(ServiceWorker.GetDirectoryLocker(CurrentAssignment.FullSmarterLogPath));
			}
		}

		/// <summary>
		/// The pause check and the wait for the lock come before the inner try. So if the lock is
		/// not obtained, the method returns without the closing status, the timing log or
		/// RaiseDone.
		/// </summary>
		protected void DoPhase2()
		{
			// Has not yet acquired the lock!
			bool boolLock = false;
			int intRecordsSkipped = 0;
			int intRecordsRead = 0;
			try
			{
				if(ServerSettings.Settings.GatherPaused == -1)
					throw new Exception("Statistics actions have been paused through an automatic or administrative action.  Please refer to the logs files.");

				TaskManager.CurrentOperation[CurrentAssignment.SiteID] = "REPROCESS2_WAITING";
				TaskManager.CurrentOperationData[CurrentAssignment.SiteID] = "";
				if(!Monitor.TryEnter(ServiceWorker.GetDirectoryLocker(CurrentAssignment.FullSmarterLogPath),TIMETOWAITFORLOCKS))
					return;
				boolLock = true;
				TaskManager.CurrentOperation[CurrentAssignment.SiteID] = "REPROCESS2_INIT";
				TaskManager.CurrentOperationData[CurrentAssignment.SiteID] = "";
				LookupSupport objSupporter = null;
				History = new SiteHistory(CurrentAssignment.SiteID,CurrentAssignment.FullSmarterLogPath, true);
				Log2 = null;
				Timing timing = new Timing();
				timing.StartTiming();
				try
				{
					#region Processing
					if(!Directory.Exists(CurrentAssignment.FullSmarterLogPath))
					{
						Log.Trace("Directory not present: " + CurrentAssignment.FullSmarterLogPath + ".  No files to reprocess.");
						ServiceWorker.SetSiteStatus(CurrentAssignment.SiteID,"");
						return;
					}					
					objSupporter = new LookupSupport(CurrentAssignment);
					Log2 = new SmarterLogFile(CurrentAssignment,objSupporter,CurrentAssignment.FullSmarterLogPath);

					// Load history
					History.Load();
					TaskManager.CurrentOperation[CurrentAssignment.SiteID] = "REPROCESS2_PROCESSING";
					TaskManager.CurrentOperationData[CurrentAssignment.SiteID] = "";
					// Folders match the yyyy-MM pattern, which sorts by time as plain text. After
					// the sort, the first entry is the earliest month and the last entry is the
					// latest.
					string[] objDirectories = Directory.GetDirectories(CurrentAssignment.FullSmarterLogPath,"????-??");					
					Array.Sort(objDirectories);
					if(objDirectories.Length == 0)
					{
						Log.Trace("No smarterlog sources are available in: " + CurrentAssignment.FullSmarterLogPath + ".  No files to reprocess.");
						ServiceWorker.SetSiteStatus(CurrentAssignment.SiteID,"");
						return;
					}

					// Figure out beginning date
					string strBeginDirectory = objDirectories[0];
					// A trailing separator would make Path.GetFileName return an empty string, so
					// it is removed before the name is parsed.
					if(strBeginDirectory.EndsWith("\\") || strBeginDirectory.EndsWith("/"))
						strBeginDirectory = strBeginDirectory.Substring(0,strBeginDirectory.Length - 1);
					string strBeginDirName = Path.GetFileName(strBeginDirectory);
					// Characters 0–3 of the folder name give the year and characters 5–6 give the
					// month. The range starts on day 1 of the earliest month.
					DateTime begin_time = new DateTime(Int32.Parse(strBeginDirName.Substring(0,4)),Int32.Parse(strBeginDirName.Substring(5,2)),1);

					// Figure out ending date
					string strEndDirectory = objDirectories[objDirectories.Length - 1];
					if(strEndDirectory.EndsWith("\\") || strEndDirectory.EndsWith("/"))
						strEndDirectory = strEndDirectory.Substring(0,strEndDirectory.Length - 1);
					string strEndDirName = Path.GetFileName(strEndDirectory);
					int intEndMonth = Int32.Parse(strEndDirName.Substring(5,2));
					int intEndYear = Int32.Parse(strEndDirName.Substring(0,4));
					// The range ends on the last day of the latest month, using DaysInMonth so
					// that short months and leap years are handled.
					DateTime end_time = new DateTime(intEndYear,intEndMonth,DateTime.DaysInMonth(intEndYear,intEndMonth));

					// Loop
					DateTime dt = begin_time;
					while(dt <= end_time)
					{
						// Breaking here leaves dt within the range, so the completion check after
						// the loop fails and no gather task is queued.
						if(ShouldAbort)
							break;
						TaskManager.CurrentOperation[CurrentAssignment.SiteID] = "REPROCESS2_PROCESSINGDATE";
						TaskManager.CurrentOperationData[CurrentAssignment.SiteID] = dt.ToString("yyyy-MM-dd");
						// The day file lives at <site log path>/<yyyy-MM>/requests-<dd>.dat. Days
						// without a file are skipped silently.
						string strFileName = Path.Combine(CurrentAssignment.FullSmarterLogPath,dt.ToString("yyyy-MM"),string.Format("requests-{0:dd}.dat",dt));
						if(File.Exists(strFileName))
						{
							string strFileStamp = string.Format("{0:yyyy-MM-dd}",dt);
							DateTime fileTimeStamp = File.GetLastWriteTime(strFileName);
							SiteHistoryEntry history = GetHistoryEntry(strFileStamp);
							// A day is reprocessed only when its file's last-write time differs
							// from the stored stamp. A new entry from GetHistoryEntry carries no
							// matching stamp, so it is processed.
							if(history.LastTimeStamp != fileTimeStamp)
							{
								ReprocessFile(dt, ref history, fileTimeStamp);
								// The entry was passed by ref and may have been updated, so it is
								// stored back under its yyyy-MM-dd key before saving.
								History.Entries[strFileStamp] = history;
								// Always save, since a reprocess will always happen, just
								// to update information from the other site file.
								History.Save();										
							}
							// Log2's good-record count is added for every existing day file,
							// whether or not that day was reprocessed in this pass.
							intRecordsRead += Log2.GoodRecordCount;
						}
						dt = dt.AddDays(1);
					}
					// This is true only when the loop ran past end_time without an abort. Only
					// then is the site status cleared and a gather task queued.
					if(dt > end_time)
					{
						ServiceWorker.SetSiteStatus(CurrentAssignment.SiteID,"");
						ServiceWorker.tasks.AddTask(new TaskThread_Gather(CurrentAssignment));
					}
					#endregion
				}
				catch(ThreadAbortException) 
				{ 
				}				
				catch(Exception exc)
				{
					// Exceptions carrying the pause message are not logged. All other exceptions
					// are logged.
					if ((exc.ToString().IndexOf("been paused through an automatic") == -1))
					{
						Log.Trace(exc);
					}
				}
				finally
				{					
					TaskManager.CurrentOperation[CurrentAssignment.SiteID] = "REPROCESS2_CLOSING";
					TaskManager.CurrentOperationData[CurrentAssignment.SiteID] = "";
					if(Log2 != null)
						Log2.Dispose();
					Log2 = null;
					timing.StopTiming();
					if(intRecordsRead > 0)
					{      
						//  The time is in seconds, and the total records are the good plus skipped 
						string strMsg =
						string.Format("Recalculate {0} - Time = {3:N0}s  Read = {1}  Skipped = {2}  Records per minute = {4}", CurrentAssignment.DomainName, intRecordsRead, intRecordsSkipped, Math.Round(timing.TotalSeconds,3), (((int)(((intRecordsRead + intRecordsSkipped) * 1000.0) / timing.TotalMilliseconds)) * 60));           
						Log.Trace(strMsg, 10);
					}
					else
					{
						string strMsg = string.Format("Recalculate {0} - Time = {1:N3}s  No new records", CurrentAssignment.DomainName, timing.TotalMilliseconds / 1000);
						Log.Trace(strMsg);
					}
				
					RaiseDone();
					TaskManager.CurrentOperation[CurrentAssignment.SiteID] = "";
					TaskManager.CurrentOperationData[CurrentAssignment.SiteID] = "";
				}
			}
			finally
			{
				if(boolLock)
					Monitor.Exit(ServiceWorker.GetDirectoryLocker(CurrentAssignment.FullSmarterLogPath));
			}
		}

		/// <summary>
		/// Looks up the history entry keyed by the day stamp. If there is none, it returns a fresh
		/// entry that carries only that stamp as its FileName.
		/// </summary>
		private SiteHistoryEntry GetHistoryEntry(string filename)
		{
            if (History.Entries.ContainsKey(filename))
				return (SiteHistoryEntry)History.Entries[filename];
			return new SiteHistoryEntry { FileName = filename };
		}
		
		/// <summary>
		/// Reprocesses one day's file. It loads the session files of the next and previous days and
		/// reopens Log2 for day dt. It then replays the lines already counted in historyEntry only
		/// to rebuild session state, and reads the remaining lines into the session reprocessor.
		/// Finally, if not aborted, it compiles the day's sessions into the stats and spider
		/// collectors.
		/// </summary>
		private void ReprocessFile(DateTime dt, ref SiteHistoryEntry historyEntry, DateTime fileStamp)
		{
			ReleaseCPU rel = new ReleaseCPU();
			LogFileEntry logFileEntry;
			Hit objHit;
			SessionItemRecord currentSession;

			// Init data for LifeStats...
			SessionFileReader tomorrowReader = new SessionFileReader();
			SessionFileReader yesterdayReader = new SessionFileReader();
			try
			{
				tomorrowReader.Load(dt.AddDays(1), CurrentAssignment);
				yesterdayReader.Load(dt.AddDays(-1), CurrentAssignment);

				Log2.Close();
				Log2.Open(dt,FileAccess.Read);

				// Reset session data for reprocess
				for(int i=0;i<historyEntry.LinesProcessed; ++i)
				{
					// These first LinesProcessed records are read only to register their sessions
					// with the session reader. They are not counted again.
					objHit = Log2.ReadSmarterLogEntry();
					// Set up sessions
					if(objHit != null && objHit.SessionID != -1)
						Log2.SessionManagerReader.GetSession(objHit.SessionID);
					if(ShouldAbort)
						return;
					// Yields the CPU: the batch size and sleep length come from the worker
					// settings.
					rel.Release(ServerSettings.Settings.WorkerRowsBeforeSleep,ServerSettings.Settings.WorkerSleepTime);
				}
				if(ShouldAbort)
					return;

				#region Reprocess all lines
				do
				{
					if(!Log2.ReadAll(out objHit, out logFileEntry, out currentSession, tomorrowReader))
						break;

					// Every hit starts as a first hit. It is set to false below only when its URL
					// already appears earlier in the session.
					objHit.FirstHitOnThisURLForSession = true;
					if(currentSession != null)
					{

						#region lifestats
						if(currentSession != null)
						{
							// Make sure to keep track of first hits on this url for session...
							if(currentSession.URIStemPath != null)
							{
								// Built once per session from the first SessionHitIndex URL ids in
								// the session's path. For example, a path of 7,9,7 with index 2
								// marks 7 and 9, so a hit on URL 7 is not a first hit.
								if(currentSession.htFirstHits == null)
								{
									currentSession.htFirstHits = new Hashtable();
									int j = 0;
									foreach(int k in currentSession.URIStemPath)
									{
										if(j >= objHit.SessionHitIndex)
											break;
										currentSession.htFirstHits[k] = true;
										j++;
									}
								}
								
								if(currentSession.htFirstHits.ContainsKey(objHit.URIStemID))
								{
									objHit.FirstHitOnThisURLForSession = false;
								}
								else
								{
									// Record this hit...
									currentSession.htFirstHits[objHit.URIStemID] = true;
								}
							}

							// If it's a file, see if any domains/referers/querystrings match
							if(logFileEntry != null)
								logFileEntry.Filter(CurrentAssignment);

							// Reprocess sessions
							Log2.Reprocess(objHit,logFileEntry,currentSession);

							// Release
							rel.Release(ServerSettings.Settings.WorkerRowsBeforeSleep,ServerSettings.Settings.WorkerSleepTime);
						}
						#endregion
					}
				}
				while(!ShouldAbort);
				#endregion
				#region Finalize
				if(!ShouldAbort)
				{
					SessionFileReader objSessionManager = Log2.SessionManagerReader;
					// Do session compiling
					StatsDataCollector objStats = new StatsDataCollector(CurrentAssignment);
					StatsDataCollector_Spider objSpiderStats = new StatsDataCollector_Spider(CurrentAssignment);
					// Only sessions the previous day's file does not already hold, and that did
					// not end before the previous day, are counted. A session that continues into
					// the next day is counted from the next day's copy.
					foreach(SessionItemRecord sessionRec in objSessionManager.AllSessionValuesSorted)
					{
						if(yesterdayReader.GetSession(sessionRec.SessionID) != null)
						{
							// Don't re-add these...
						}
						else if(sessionRec.SessionEnd.Date < dt.AddDays(-1))
						{
							// Don't add these...
						}
						else
						{
							SessionItemRecord sessionToUse = tomorrowReader.GetSession(sessionRec.SessionID);
							if(sessionToUse != null)
							{
								objStats.OnSessionCompleted(this,new SessionCompletedEventArgs(sessionToUse),Log2.lookupSupporter);
								objSpiderStats.OnSessionCompleted(this,new SessionCompletedEventArgs(sessionToUse),Log2.lookupSupporter);
							}
							else
							{
								objStats.OnSessionCompleted(this,new SessionCompletedEventArgs(sessionRec),Log2.lookupSupporter);
								objSpiderStats.OnSessionCompleted(this,new SessionCompletedEventArgs(sessionRec),Log2.lookupSupporter);
							}
						}
					}

					// Erase remaining stats
					objStats.ChangeStatDay(DateTime.MinValue);
					objSpiderStats.ChangeStatDay(DateTime.MinValue);
				}

				// History is updated with how much progress was made.
				if(!ShouldAbort)
					historyEntry.LastTimeStamp = fileStamp;
				historyEntry.LinesProcessed = Log2.LineOffset;
				#endregion	
			}
			catch(IOException exc)
			{
				// An IOException with this message text is dropped without logging. All other
				// IOExceptions are logged.
				if(exc.Message.IndexOf("The process cannot access the file") > -1)
				{
					// ignore
				}
				else
				{
					Log.Trace(exc);
				}
			}
			catch(Exception exc)
			{
				Log.Trace(exc);
			}
			finally
			{
				// Always closes the day's log, forces a garbage collection and erases the site's
				// temp files, even after an abort or an error.
				Log2.Close();
				GC.Collect();
				CurrentAssignment.EraseTempFiles();
			}
		}
	}
}
