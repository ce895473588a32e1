/*
 * Owns the lease-check and daily-data thread instances and starts or stops them, together with the
 * static email report thread, when Application_Start calls StartThreads and ShutdownRoutine calls
 * StopThreads.
 */
using SSWeb.HelperClasses.BackgroundTasks;

namespace SSWeb
{
    /// <summary>
    /// The threads of e-mail reports, lease checks and daily data.
    /// </summary>
    public partial class Global
    {
        private static readonly LeaseCheckThread LeaseCheck = new LeaseCheckThread();
        private static readonly SendDailyDataThread SendDailyData = new SendDailyDataThread();

        static partial void StartThreads()
        {
            EmailReportThread.Start();
            LeaseCheck.Start();
            SendDailyData.Start();
        }

        static partial void StopThreads()
        {
            EmailReportThread.Stop();
            LeaseCheck.Stop();
            SendDailyData.Stop();
        }
    }
}
