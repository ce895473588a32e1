/*
 * Base class for one named background worker. Subclasses override TS to supply the thread body,
 * and Start launches a new thread only when no earlier thread is still alive.
 */
using System.Threading;
using EvbeDex.Common.ExtensionMethods;
namespace SSWeb.HelperClasses.Threads;
public class BackgroundProcessThread
{
    /// <summary>
    /// Static on the base class, so Start calls from every subclass share this one lock.
    /// </summary>
    private static readonly object Threadlocker = new object();

    protected string Name = "BackgroundThread";

    private int _percentageDone;

    private Thread _thd;

    public virtual int PercentageDone
    {
        get
        {
            return _percentageDone;
        }
        set
        {
            Interlocked.Exchange(ref _percentageDone, value);
        }
    }

    public bool Running
    {
        get
        {
            if (_thd != null)
            {
                return _thd.IsAlive;
            }
            return false;
        }
    }

    protected virtual ThreadStart TS => DoNothing;

    protected BackgroundProcessThread()
    {
    }

    protected void DoNothing()
    {
    }

    public void Start()
    {
        using (Threadlocker.FullLock())
        {
            if (!Running)
            {
                // Progress is reset before the new thread starts, so a reader never sees the
                // previous run's value after a restart.
                PercentageDone = 0;
                _thd = new Thread(TS)
                {
                    IsBackground = true,
                    Name = Name
                };
                _thd.Start();
            }
        }
    }

    public void Stop()
    {
    }

    public void Abort()
    {
        // Requires an earlier Start call, because _thd is null until then. Waits one second before
        // aborting the thread.
        Thread.Sleep(1000);
        _thd.Abort();
    }
}
