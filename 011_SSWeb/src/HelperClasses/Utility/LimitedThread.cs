/*
 * Runs a delegate on its own thread while limiting how many such threads run at once across the
 * process, and can abort the thread after a time limit. Start waits until the shared counter has
 * room, makes sure one controller thread exists, and then starts the worker. DoWork runs the
 * delegate and releases its counter slot when it exits. The controller checks every 15 ms for
 * timed threads past their limit, aborts them, and stops once the counter drops to zero or below.
 */
using System;
using System.Collections.Generic;
using System.Threading;

namespace SSWeb.HelperClasses.Utility
{
    public class LimitedThread
    {
        public Thread InnerThread;

        private ThreadStart internalStart;
        /// <summary>
        /// Shared limit that every Start checks; a change affects only Start calls made after it.
        /// </summary>
        public static Int32 MaxThreads = 100;

        /// <summary>
        /// Counts threads that have taken a slot and not yet left DoWork; it is only changed
        /// through Interlocked.
        /// </summary>
        private static Int32 RunningThreads = 0;


        private DateTime threadStartTime;
        /// <summary>
        /// A value of -1 means no time limit; Start registers the thread for timing only when this
        /// is positive.
        /// </summary>
        private int internalAbortTime = -1;
        /// <summary>
        /// Timed threads that CleanThreads checks, guarded by this list's SyncRoot.
        /// </summary>
        private static System.Collections.ArrayList TimedThreadList = new System.Collections.ArrayList(100);
        private static System.Threading.Thread ControllerThread = null;
        private static readonly object ControllerLock = new object();
        private ThreadStart onaborted;

        private LimitedThread()
        {
        }

        public LimitedThread(ThreadStart start)
        {
            internalStart = start;
            InnerThread = new Thread(DoWork);
            InnerThread.Name = "LimitedThread";
        }

        public LimitedThread(ThreadStart start, Int32 MSBeforeAbort, ThreadStart aborted)
        {
            internalStart = start;
            onaborted = aborted;
            internalAbortTime = MSBeforeAbort;
            InnerThread = new Thread(DoWork);
            InnerThread.Name = "LimitedThread";
        }

        private static void ControlLoop()
        {
            while (true)
            {
                System.Threading.Thread.Sleep(15);
                CleanThreads();
                lock (ControllerLock)
                {
                    if (RunningThreads <= 0)
                    {
                        ControllerThread = null;
                        return;
                    }
                }
            }
        }

       /// <summary>
       /// Expired entries are gathered first and removed afterwards because the list cannot change
       /// while foreach walks it; for example, with a limit of 500 that started 600 ms ago, 600
       /// &gt; 500, so the thread is aborted.
       /// </summary>
       static void CleanThreads()
        {
            DateTime now = DateTime.Now;
            System.Collections.ArrayList Aborted = new System.Collections.ArrayList();
            lock(TimedThreadList.SyncRoot)
            {
                foreach (LimitedThread t in TimedThreadList)
                {
                    if(now.Subtract(t.threadStartTime).TotalMilliseconds > t.internalAbortTime )
                    {
                        t.InnerThread.Abort();
                        Aborted.Add(t);
                    }
                    // This sleep runs once per entry while the lock is held, so a scan of n
                    // threads takes at least n ms.
                    System.Threading.Thread.Sleep(1);
                }
                foreach (LimitedThread t in Aborted)
                {
                    TimedThreadList.Remove(t);
                }
            }
        }

        public void Start()
        {
            // Increment reserves a slot in advance; with MaxThreads 100 and a count of 100 it
            // yields 101 > 100, so the slot is given back and Start retries after 1 ms.
            while (System.Threading.Interlocked.Increment(ref RunningThreads) > MaxThreads)
            {
                System.Threading.Interlocked.Decrement(ref RunningThreads);
                Thread.Sleep(1);
            }
            lock (ControllerLock)
            {
                if (ControllerThread == null)
                {
                    ControllerThread = new Thread(ControlLoop);
                    ControllerThread.Name = "LimitedThread Controller";
                    ControllerThread.Start();
                }
            }
            InnerThread.Start();
            if (internalAbortTime > 0)
            {
                // The time is recorded after InnerThread.Start, so timing begins slightly after
                // the work does.
                threadStartTime = DateTime.Now;
                lock (TimedThreadList.SyncRoot)
                {
                    TimedThreadList.Add(this);
                }
            }
        }

        void DoWork()
        {
            try
            {
                internalStart();
            }
            catch (ThreadAbortException)
            {
                // Reached when CleanThreads aborts this thread; the callback runs on the worker
                // thread itself.
                if(onaborted!=null)
                    onaborted();
            }
            finally
            {
                // The slot is released on every exit path, so waiting Start calls and the
                // controller's shutdown check see the right count.
                System.Threading.Interlocked.Decrement(ref RunningThreads);
            }
        }
    }
}
