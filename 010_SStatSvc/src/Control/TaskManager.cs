/*
 * Runs queued TaskThread jobs on one background worker thread, started by StartProcessing and
 * ended by StopProcessing or Dispose. AddTask, InsertTask, ForceInsertTask and StopProcessingSite
 * change the pending queue and the running list under TaskManagerLocker. Every 50 ms, DoWork takes
 * the same lock, drops running tasks that are done or have run too long, then starts queued tasks
 * up to MaxCurrentThreads. When a free slot finds the queue empty, TasksCompleted fires once, and
 * it can fire again only after AddTask queues a new task.
 */
namespace SStatSvc.Control
{
	using System;
	using System.Collections;
	using System.Collections.Generic;
	using System.Threading;

    using RalveLia.Config.Remoting.Interfaces; using RalveLia.Config.Remoting.POCO;

	using SStatSvc.Utility;

    public class TaskManager : IDisposable
    {
		#region TasksCompleted Event

		public delegate void TasksCompletedHandler();
		public event TasksCompletedHandler TasksCompleted;

		#endregion

        #region Variable Declarations

        /// <summary>
        /// These tables are static, so every TaskManager instance shares them; the Synchronized
        /// wrappers make single calls on them thread-safe.
        /// </summary>
        public static SortedList CurrentOperation = SortedList.Synchronized(new SortedList());
        public static SortedList CurrentOperationData = SortedList.Synchronized(new SortedList());
        public static SortedList CurrentRowsSkipped = SortedList.Synchronized(new SortedList());
        public static SortedList CurrentRowsParsed = SortedList.Synchronized(new SortedList());
        public static SortedList CurrentFile = SortedList.Synchronized(new SortedList());

        /// <summary>
        /// DoWork stops and evicts a task once SecondsRunning passes this value, whether or not the
        /// task is done; the default is five minutes.
        /// </summary>
        public static int   MaxTimeSlotInSeconds            = 300;

        /// <summary>
        /// DoWork starts queued tasks until CurrentTasks holds this many; with the default of 1,
        /// tasks run one at a time.
        /// </summary>
        public static int   MaxCurrentThreads               = 1;

        public static ThreadPriority Priority               = ThreadPriority.Normal;

        /// <summary>
        /// CurrentTasks is a plain List that is only read or changed under TaskManagerLocker;
        /// PendingTasks is synchronized, but its clear-and-refill edits still rely on the lock.
        /// </summary>
        private List<TaskThread> CurrentTasks;
        private Queue PendingTasks;
        private Thread thd;
        /// <summary>
        /// StopProcessing sets this flag and DoWork checks it once per loop, so the worker ends
        /// after its current pass.
        /// </summary>
        private bool endTask = false;
		
        public static  float        MemoryUsageLow          = 0.0f; //how low memory has gone for any task thread
        public static  float        MemoryUsageHigh         = 0.0f; //how high memory has gone for any task thread
        public static  float        MemoryUsageCurrent      = 0.0f; //output only variable: how much memory used by this taskthread at this instant

        public static int           MemoryHighSiteID        = 0;
        public static string        MemoryHighSiteName      = "";
        public static int           RunningQueries          = 0;
        public static int           HighRunningQueries      = 0;

        public static int           CurrentSiteID           = 0;
        public static string        CurrentSiteName         = "";

		/// <summary>
		/// Whether or not the tasks completed event has been sent
		/// </summary>
		private bool tasksCompletedSent = false;

		/// <summary>
		/// The task managers sync object
		/// </summary>
        private object TaskManagerLocker = "TaskManagerLocker";

        #endregion

        #region Constructor

        /// <summary>
        /// Constructor
        /// </summary>
        public TaskManager()
        {
			CurrentTasks = new List<TaskThread>();
			PendingTasks = Queue.Synchronized(new Queue());
		}

		#endregion

		#region Properties

		/// <summary>
		///  Gets the number of waiting and pending tasks
		/// </summary>
		public int Count
		{
			get
			{
				// The sum includes tasks that have finished but that DoWork has not yet removed.
				return CurrentTasks.Count + PendingTasks.Count;
			}
		}

		#endregion

		#region IDisposable Implementation

		/// <summary>
		/// The dispose method
		/// </summary>
		public void Dispose()
		{
			// Queued tasks stay in PendingTasks; only the worker and the running tasks are
			// stopped.
			StopProcessing();
			GC.SuppressFinalize(this);
		}

		#endregion

		#region Methods

        /// <summary>
        /// Moves tt to the front of the queue and drops any pending task equal to it; if an equal
        /// task is running, nothing changes. Example: with pending [A, B, C], inserting B gives [B,
        /// A, C].
        /// </summary>
        public void InsertTask(TaskThread tt)
        {
			Queue temp = new Queue();

			lock (TaskManagerLocker)
			{
            //Need to verify that the same file is not already being prosesed, which can occur when the service is restarted
				foreach (TaskThread t in CurrentTasks)
				{
				    if (t.IsRunning)
				    {
				        if (t.Equals(tt))
				        {
				            return;
				        }
				    }
				}
            //End the verification

            foreach(TaskThread tta in PendingTasks)
            {
                // Rebuilding through temp keeps the other tasks in their order behind the new
                // head.
                if(!tta.Equals(tt))
                {
                    temp.Enqueue(tta);
                }
            }
            PendingTasks.Clear();
			PendingTasks.Enqueue(tt);
			foreach(TaskThread tta in temp)
			{
				PendingTasks.Enqueue(tta);
			}
			}
        }
        /// <summary>
        /// Works like InsertTask, except that it never checks running tasks, so an equal task can
        /// be queued while one is running.
        /// </summary>
        public void ForceInsertTask(TaskThread tt)
        {
            Queue temp = new Queue();
			lock (TaskManagerLocker)
			{
            foreach(TaskThread tta in PendingTasks)
            {
                if(!tta.Equals(tt))
                {
                    temp.Enqueue(tta);
                }
            }
            PendingTasks.Clear();
            PendingTasks.Enqueue(tt);
            foreach(TaskThread tta in temp)
            {
                PendingTasks.Enqueue(tta);
            }
        }
		}

        /// <summary>
        /// Adds tt to the back of the queue unless an equal task is running or already pending.
        /// </summary>
        public void AddTask(TaskThread tt)
        {
            bool add = true;

			lock (TaskManagerLocker)
			{
				foreach(TaskThread t in CurrentTasks)
				{
					if(t.IsRunning)
					{
						if(t.Equals(tt))
						{
							add = false;
						}
					}
				}
			
				foreach(TaskThread t in PendingTasks)
				{
					if(t.Equals(tt))
					{
						add = false;
					}
				}
			
				if(add)
				{
					PendingTasks.Enqueue(tt);
					// Lets DoWork raise TasksCompleted again once this new work drains.
					tasksCompletedSent = false;
				}
			}
        }

        /// <summary>
        /// Stops and removes every running task whose SiteID matches, then rebuilds the queue
        /// without that site's tasks, keeping the rest in order.
        /// </summary>
        public void StopProcessingSite(int siteID)
        {
            Queue temp = new Queue();
            ArrayList siteTasks = new ArrayList();
            lock (TaskManagerLocker)
            {
                foreach (TaskThread t in CurrentTasks)
                {
                    if (t.SiteID == siteID)
                    {
                        siteTasks.Add(t);
                    }
                }
                // Matches are collected first because removing from CurrentTasks inside its own
                // foreach would throw.
                foreach (TaskThread r in siteTasks)
                {
                    r.StopProcessing();
                    CurrentTasks.Remove(r);
                }
                siteTasks.Clear();
                foreach (TaskThread t in PendingTasks)
                {
                    if (t.SiteID != siteID)
                    {
                        temp.Enqueue(t);
                    }
                }
                PendingTasks.Clear();
                foreach (TaskThread t in temp)
                {
                    PendingTasks.Enqueue(t);
                }
            }
        }

        /// <summary>
        /// Any earlier worker is joined first, so at most one DoWork loop runs.
        /// </summary>
        public void StartProcessing()
        {
			StopProcessing();
			endTask = false;
            thd = new Thread(new ThreadStart(this.DoWork));
			thd.Name = "Task_Manager";
			thd.IsBackground = true;
            thd.Priority = ThreadPriority.Normal;
			thd.Start();
		}
		
        /// <summary>
        /// Join blocks the caller until DoWork has finished its shutdown step and stopped every
        /// running task.
        /// </summary>
        public void StopProcessing()
        {
            if(thd != null)
            {
                endTask = true;
                if(thd.IsAlive)
                {
                    thd.Join();
                }
                thd = null;
			}
		}
        private void DoWork()
        {
            Log.Trace("Task manager started", -10);
            TaskThread t;
            ArrayList temp = new ArrayList();
            int i;
            int j;

            while (!endTask)
            {
				lock (TaskManagerLocker)
				{
                    try
                    {
                        temp.Clear();
                        for (i = 0; i < CurrentTasks.Count; i++)
                        {
                            t = CurrentTasks[i];
                            // Example: with the default limit, a task at 301 seconds is stopped
                            // here even if IsDone is false.
                            if (t.IsDone || t.SecondsRunning > MaxTimeSlotInSeconds)
                            {
                                temp.Add(t);
                            }
                        }
                        foreach (TaskThread rt in temp)
                        {
                            rt.StopProcessing();
                            CurrentTasks.Remove(rt);
                        }

                        // This loop starts one task for each free slot; if no slot is free it does
                        // not run, so an empty queue raises no event while tasks are still
                        // running.
                        for (j = CurrentTasks.Count; j < MaxCurrentThreads; j++)
                        {
                            if (PendingTasks.Count == 0)
                            {
                                // Throwing here is how DoWork signals that the queue is empty; the
                                // catch below turns it into the TasksCompleted event.
                                throw new InvalidOperationException();
                            }
                            t = (TaskThread)PendingTasks.Dequeue();
                            if (t != null)
                            {
                                CurrentTasks.Add(t);
                                t.StartProcessing();
                            }
                        }
                    }
                    catch (InvalidOperationException)
                    {
                        // tasksCompletedSent limits the event to once per drain. Handlers run on
                        // the worker thread while it holds TaskManagerLocker.
                        if (!tasksCompletedSent)
                        {
                            tasksCompletedSent = true;
							if (TasksCompleted != null)
							{
								TasksCompleted();
							}
                        }
                    }
                    catch (Exception ex)
                    {
                        Log.Trace(ex);
                    }
				}
                // Sleeping outside the lock lets other threads add or insert tasks between passes.
                Thread.Sleep(50);
				}
            Log.Trace("Task manager stopped", -10);
            // Stops every still-running task when the loop ends, so nothing outlives the manager's
            // worker.
            lock (TaskManagerLocker)
					{
                temp.Clear();
                for (i = 0; i < CurrentTasks.Count; i++)
                {
                    t = CurrentTasks[i];
                    if (t != null)
                    {
                        t.StopProcessing();
                    }
                }        
                CurrentTasks.Clear();
   }
            
		}
        #endregion
    }
}
