using System;
using System.Threading;
using System.IO;
using SStatSvc.Communication;
using EvbeDex;
using SStatSvc.Config;
using SStatSvc.LogFiles;
using SStatSvc.SQL;
using SStatSvc.Utility;

namespace SStatSvc.Control
{
	/// <summary>
	/// Summary description for TaskThread.
	/// </summary>

	#region TaskThread
	public class TaskThread : IDisposable
	{
		public const int TIMETOWAITFORLOCKS = 1000*60*15; // wait 15 minutes for locks before aborting

		#region Protected member variables
		public delegate void DoneProcessingHandler(TaskThread sender);
		public event DoneProcessingHandler DoneProcessing;

		protected DateTime taskBegin = DateTime.Now;
		protected Thread thd;
		public string ThreadName = "Generic_Task_Thread";
		protected bool endTask = false;
		protected bool started = false;

		public TaskTypes TaskType;
		public int SiteID;
		public SiteSettings CurrentAssignment;
		#endregion

		public TaskThread() { }

		public void Dispose() { StopProcessing(); }
		public bool IsRunning
		{
			get
			{
				if (thd==null) return false;
				return thd.IsAlive;
			}
		}
		public bool ShouldAbort { get { return endTask; } }
		public int SecondsRunning { get { return (int)DateTime.Now.Subtract(taskBegin).TotalSeconds; } }
		public bool IsDone { get { return (started && IsRunning == false); } }

		public override bool Equals(object obj)
		{
			if(obj is TaskThread)
				return (SiteID == ((TaskThread)obj).SiteID);
			else
				return false;
		}
		public override int GetHashCode()
		{
			return SiteID;
		}

		#region Public methods
		protected void RaiseDone()
		{
			if (DoneProcessing!=null)
			{
				DoneProcessing(this);
			}
		}
		public virtual void StartProcessing()
		{
			StopProcessing();
			Log.Trace("Starting task " + TaskType + " for " + CurrentAssignment.SiteID,-100);
			taskBegin = DateTime.Now;
			endTask = false;
			thd = new Thread(new ThreadStart(this.DoWork));
			thd.Name = ThreadName;
			thd.IsBackground = true;
			thd.Priority = TaskManager.Priority;
			thd.Start();
			System.Threading.Thread.Sleep(10); // give worker thread a chance to start processing
			started = true;
		}

		public virtual void StopProcessing()
		{
			if (thd!=null)
			{
				try
				{
					// Setting the priority of a thread that has just ended throws under .NET but aborts Mono: skip it there.
					if (thd.IsAlive && Type.GetType("Mono.Runtime") == null)
					{
						if (thd.Priority == ThreadPriority.BelowNormal || thd.Priority == ThreadPriority.Lowest)
							thd.Priority = ThreadPriority.Normal;
					}
				}
				catch {}
				endTask = true;

				if(thd.IsAlive)
				{
					if(!thd.Join(TIMETOWAITFORLOCKS)) // Wait for all locks to break.  We want to give our tasks plenty of time to finish importing... don't hard kill if we can avoid it.
					{
						Log.Trace("Could not stop task after 15 minutes " + TaskType + " for " + CurrentAssignment.SiteID);
						ServerSettings.Settings.SendErrorEmail("Thread had to be aborted on " + Constants.MachineName,"Could not stop task after 15 minutes " + TaskType + " for " + CurrentAssignment.SiteID);
						thd.Abort();	// If after a long time thd.Join still hasn't happened, then something is locking up and we need to abort the task and start a new one.
					}
				}
				thd = null;
			}
		}
		#endregion

		#region Private methods
		protected virtual void DoWork()
		{
		}
		#endregion

	}
	#endregion

	public class TaskThread_ReImport : TaskThread
	{
		public TaskThread_ReImport(SiteSettings CurrentAssignmentIn)
		{
			this.TaskType = TaskTypes.ReImport_Site;
			this.SiteID = CurrentAssignmentIn.SiteID;
			CurrentAssignment = CurrentAssignmentIn;
			ThreadName = "ReImport_For_" + CurrentAssignmentIn.SiteID;
		}
		protected override void  DoWork()
		{
			bool gotFtpDownloadDirLock = false;
			try
			{
				if(!Monitor.TryEnter(ServiceWorker.GetDirectoryLocker(CurrentAssignment.FullSmarterLogPath),TaskThread.TIMETOWAITFORLOCKS)) // Wait for the FTP Download thread to exit.  We don't want to cause problems if the FTP download is trying to read the same directory.
				{
					return;
				}
				gotFtpDownloadDirLock = true;
				TaskManager.CurrentOperation[CurrentAssignment.SiteID] = "REIMPORT_CLEANING";
				TaskManager.CurrentOperationData[CurrentAssignment.SiteID] = "";

				try
				{
					Directory.Delete(CurrentAssignment.FullSmarterLogPath,true);
				}
				catch(DirectoryNotFoundException) { /* This one is expected */ }
				catch(Exception ex)
				{
					Log.Trace(ex);
				}
				try
				{
					Directory.Delete(CurrentAssignment.GetFtpDirectory(),true);
				}
				catch(DirectoryNotFoundException) { /* This one is expected */ }
				catch(FileNotFoundException) { /* This one is expected */ }
				catch(Exception ex)
				{
					Log.Trace(ex);
				}
				FtpDownloadThread.ImmediateRefreshFlag = true; // Set a flag to trigger the Ftp download to check immediately instead of waiting on its current timer to run out.
				ServiceWorker.SetSiteStatus(CurrentAssignment.SiteID,"");
				ServiceWorker.tasks.ForceInsertTask(new TaskThread_Gather(CurrentAssignment));
				TaskManager.CurrentOperation[CurrentAssignment.SiteID] = "";
				TaskManager.CurrentOperationData[CurrentAssignment.SiteID] = "";
			}
			finally
			{
				if(gotFtpDownloadDirLock) Monitor.Exit(ServiceWorker.GetDirectoryLocker(CurrentAssignment.FullSmarterLogPath));
			}
		}
	}
}
