/*
 * Runs one thread, not marked as background, that flushes four application logs every 15 seconds.
 * After SignalStop it flushes once more and exits. Start does nothing while the thread is alive.
 * It resets the stop event, so a start after a stop runs normally.
 */
using System.Threading;
using EvbeDex.Common.ExtensionMethods;
namespace SSWeb.HelperClasses.Utility;
public static class LoggingThread
{
    private static readonly object ThreadLocker = new object();

    private static readonly ManualResetEvent StopSignal = new ManualResetEvent(initialState: false);

    private static Thread _thd;

    public static void Start()
    {
        using (ThreadLocker.FullLock())
        {
            if (_thd != null && _thd.IsAlive)
            {
                return;
            }
            StopSignal.Reset();
            _thd = new Thread(ThreadFunc)
            {
                Name = "Logging",
                Priority = ThreadPriority.Normal
            };
            _thd.Start();
        }
    }

    public static void SignalStop()
    {
        StopSignal.Set();
    }

    private static void ThreadFunc()
    {
        // WaitOne returns false on the 15-second timeout, so the loop flushes again; once the
        // signal is set it returns true and the loop ends.
        while (!StopSignal.WaitOne(15000))
        {
            FlushAllLogs();
        }
        FlushAllLogs();
    }

    private static void FlushAllLogs()
    {
        RalveLia.Config.Utility.Logging.Log.SSWeb.Flush();
        RalveLia.Config.Utility.Logging.Log.ServiceCommunication.Flush();
        RalveLia.Config.Utility.Logging.Log.Move.Flush();
        RalveLia.Config.Utility.Logging.Log.EmailReports.Flush();
    }
}
