/*
 * Runs one background thread that sends email reports at intervals, one server at a time. Start
 * creates and starts that thread under threadlocker. DoWork loops until Stop sets abortThread,
 * calling SendReports only for the free edition or a license with MaxSites of 1, and then sleeping
 * EmailReportsSendInterval hours in one-second steps. SendReports refills the shared static
 * dtServers table with server IDs, pings each server, and runs ProcessEmailReports for the
 * responsive ones. It records start and end times or an error marker for each server, and the
 * IsRunning flag keeps two passes from overlapping.
 */
namespace SSWeb.HelperClasses
{
    using System;
    using System.Data;
    using System.Diagnostics;
    using System.Threading;
    using System.Text;
    using System.Web;
    using System.Net.NetworkInformation;
    using System.Web.Security;
    using System.Web.UI;
    using EvbeDex.Common;
    using RalveLia.Config;
    using SSWeb.HelperClasses.Utility;

    public class EmailReports
    {
        #region Private Variables

        /// <summary>
        /// Only the constructor sets this field, and no static member reads it.
        /// </summary>
        private System.Web.UI.Page thisPage; //set if called from a presentation page, null if called from service
        #endregion Private Variables


        #region One Time Properties

        /// <summary>
        /// A single thread object is kept for the whole process. Once it has started or ended,
        /// Start does not replace it.
        /// </summary>
        private static Thread thEmail = null;

        //Variables for shutting down thread
        public static bool abortThread = false;
        #endregion One Time Properties


 


        /// <summary>
        /// startTime and checkTime are local times, whereas the per-server times in dtServers are
        /// UTC.
        /// </summary>
        public static DateTime startTime = DateTime.MinValue;
        public static DateTime endTime = DateTime.MinValue;
        public static DateTime checkTime = DateTime.MinValue;



        #region Start, Stop, Helpers

        /// <summary>
        /// This is incremented and decremented around each ProcessEmailReports call. SendReports
        /// waits for it to return to zero before starting the next server.
        /// </summary>
        private static int intThreadCount = 0;

        //used to keep track of the servers
        public static DataTable dtServers = new DataTable();

        /// <summary>
        /// New constructor so we can pass in the page
        /// </summary>
        /// <param name="ThisPage"></param>
        public EmailReports(Page ThisPage)
        {
            thisPage = ThisPage;
        }

        private static object threadlocker = new Object();

        /// <summary>
        /// Starts the thread
        /// </summary>
        public static void Start()
        {
            try
            {
                lock (threadlocker)
                {
                    // Columns are added only while the thread is still Unstarted, so calling Start
                    // again does not add them twice. SendReports relies on Start having created
                    // them.
                    if (thEmail == null)
                        thEmail = new Thread(new ThreadStart(DoWork));

                    if (thEmail.ThreadState == System.Threading.ThreadState.Unstarted)
                    {
                        //initial dataset gets one for each server
                        dtServers.Columns.Add("ServerID");
                        dtServers.Columns.Add("StartTime");
                        dtServers.Columns.Add("EndTime");

                        // The abort flag is cleared before starting, so an earlier Stop does not
                        // end the new thread at once.
                        abortThread = false;
                        // Because it is a background thread, it does not keep the process alive at
                        // shutdown.
                        thEmail.IsBackground = true;
                        thEmail.Name = "emailReports";
                        thEmail.Start();
                    }
                }
            }
            catch (Exception ex)
            {
                Log.Trace(ex);
            }
        }

        /// <summary>
        /// Stops the thread, sets the variables
        /// </summary>
        public static void Stop()
        {
            abortThread = true;
        }

        #endregion Start, Stop, Helpers

        private static void DoWork()
        {
            if (WaitSecondsShouldAbort(1))
                return;

            while (!abortThread)
            {
                try
                {
                    ConfigSettings settings = AppConfigFile.Settings;

                    // When the license condition fails, no reports are sent, but the loop still
                    // waits the full interval.
                    if ((HelperClasses.Licensing.LicensingHelper.Edition == EvbeDex.Common.Licensing.Models.EditionType.Free) || (HelperClasses.Licensing.LicensingHelper.ProductLicense.MaxSites == 1))
                    {
                        SendReports();
                    }

                    int sleepTime = settings.EmailReportsSendInterval;

                    // The interval is in hours, so 24 gives 86,400 one-second sleeps. A value of 0
                    // or less returns at once without waiting.
                    if (WaitSecondsShouldAbort((60 * 60) * sleepTime))
                        return;
                }
                catch (Exception e)
                {
                    Log.Trace(e);

                    // After an exception the thread waits two minutes, checking for a stop each
                    // second, and then tries again.
                    if (WaitSecondsShouldAbort(120))
                        return;
                }
            } //end of while
        }

        /// <summary>
        /// Sends all the email for the reports
        /// </summary>
        private static void SendReports()
        {
            // The check and set happen under one lock, so a second caller returns immediately
            // while a pass is in progress.
            lock (IsRunningLocker)
            {
                if (IsRunning)
                    return; //just return, only email one time is needed
                IsRunning = true;
            }

            try
            {
                ConfigSettings settings = AppConfigFile.Settings;

                lock (GetServersLocker)
                {
                    // The table is cleared and refilled from the current server list on each pass,
                    // so earlier times are discarded.
                    dtServers.Clear();
                    ConfigServer[] servers = AppConfigFile.GetAllServers();
                    Array.Sort(servers, null, 0, servers.Length, new ServerIDComparer());

                    // build the new table of servers
                    foreach (ConfigServer server in servers)
                    {
                        DataRow newRow = dtServers.NewRow();
                        newRow["ServerID"] = server.ID;
                        dtServers.Rows.Add(newRow);
                    }
                }

                startTime = DateTime.Now;

                Log.Trace("-- Starting Reports", "EmailReports.log");
                Log.Trace("----------------------- EMAIL REPORTS THREAD STARTED ----------------------", "EmailReports_detailed.log", -10, "Debugging", 0);

                foreach (DataRow dr in dtServers.Rows)
                {
                    try
                    {
                        bool email = false;
                        // Only servers that answer the ping are processed. The others get an error
                        // marker and, if enabled, an error email.
                        bool isAlive = ServiceCommunication.PingServer(Convert.ToInt32(dr["ServerID"]));

                        if (isAlive)
                        {
                            // This polls every 20 ms. A stop request returns out of SendReports,
                            // and the finally block still clears IsRunning.
                            while (intThreadCount > 0) // wait til other threads are done running to start this one.
                            {
                                if (WaitMillisecondsShouldAbort(20))
                                    return;
                            }

                            Log.Trace("  ~~ Server ID: " + dr["ServerID"] + " starting", "EmailReports.log");

                            try
                            {
                                // The counter is raised before the work and lowered in finally, so
                                // it returns to zero even when Start throws.
                                Interlocked.Increment(ref intThreadCount);
                                dr["StartTime"] = DateTime.UtcNow;
                                ProcessEmailReports per = new ProcessEmailReports();
                                email = per.Start(Convert.ToInt32(dr["ServerID"]));
                                Log.Trace("  ~~ Server ID: " + dr["ServerID"] + " done", "EmailReports.log");
                            }
                            catch (Exception ex)
                            {
                                Log.Trace(ex.ToString(), "EmailReports_detailed.log", -10, "Debugging", 0);
                                Log.Trace("  ~~ Server ID: " + dr["ServerID"] + " EXCEPTION: " + ex.ToString(), "EmailReports.log");
                            }
                            finally
                            {
                                Interlocked.Decrement(ref intThreadCount);
                                dr["EndTime"] = DateTime.UtcNow;
                            }

                            // When Start returns false or throws, EndTime is blanked, so the row
                            // keeps its start time but shows no end.
                            if (email == false)
                                dr["EndTime"] = "";
                        }
                        else
                        {
                            Log.Trace("Exception: SERVER ID " + dr["ServerID"] + " IS UNRESPONSIVE", "EmailReports_detailed.log", -10, "Debugging", 0);
                            Log.Trace("  ~~ Server ID: " + dr["ServerID"] + " UNRESPONSIVE", "EmailReports.log");

                            if (settings.EmailReportsSendErrorEmails)
                            {
                                GEN_Functions.SendErrorEmail("Server Unresponsive", "Server ID: " + dr["ServerID"] + " is unresponsive to pings.", "");
                            }

                            // The StartTime column holds either a timestamp or this marker text.
                            dr["StartTime"] = "ERRORED - Not Started";
                        }
                    }
                    catch
                    {
                    }
                }
                Log.Trace("----------------------- EMAIL REPORTS THREAD ENDED ----------------------\r\n ", "EmailReports_detailed.log", -10, "Debugging", 0);

                bool overtime = false;

                //after servers given time run, check for overtime
                try
                {
                    checkTime = DateTime.Now;
                    int reportSendTimeLimitMunites = 240;
                    // Example: a start at 08:00 and a check at 12:30 gives 270 minutes, which
                    // exceeds the 240-minute limit.
                    int minutesTookToSend = (int)checkTime.Subtract(startTime).TotalMinutes;

                    if (minutesTookToSend > reportSendTimeLimitMunites)
                    {
                        if (overtime == false)
                        {
                            overtime = true;
                        }
                    }

                    //doesn't need much CPU usage, so a wait time is necessary
                    Thread.Sleep(500);

                }
                catch
                { }

                StringBuilder sb = new StringBuilder();
                foreach (DataRow dr in dtServers.Rows)
                {
                    // One HTML line is built per server from the three columns, for example
                    // "Server ID: 3 Start Time: ... End Time: ...".
                    sb.AppendFormat("<b>Server ID:</b> {0} &nbsp;&nbsp;<b>Start Time:</b> {1} &nbsp;&nbsp;<b>End Time:</b> {2}<br>", dr["ServerID"], dr["StartTime"], dr["EndTime"]);
                }
                
                Log.Trace("", "EmailReports.log");
            }
            finally
            {
                lock (IsRunningLocker)
                {
                    // The flag is reset in finally, so the next interval can run even after an
                    // exception or a stop request.
                    IsRunning = false;
                }
            }
        }

        private static bool IsRunning = false;
        private static object IsRunningLocker = new object();
        private static object GetServersLocker = new object();

        #region Private Methods

        /// <summary>
        /// Waits a total of "seconds" seconds. Breaks up for how long thread waits, checks if should abort thread.
        /// </summary>
        /// <param name="seconds">Total seconds to wait.</param>
        /// <returns>False if has not waited the total amount, true if abort thread</returns>
        private static bool WaitSecondsShouldAbort(int seconds)
        {
            // The abort flag is checked after every one-second sleep, so Stop is noticed within
            // about a second. A value of 0 or less returns false at once.
            for (int x = 0; x < seconds; x++)
            {
                System.Threading.Thread.Sleep(1000);

                if (abortThread)
                    return true;
            }

            return false;
        }

        /// <summary>
        /// Waits a total of "ms" milliseconds.
        /// </summary>
        /// <param name="ms">Total ms to wait.</param>
        /// <returns>False if has not waited the total amount, true if abort thread</returns>
        private static bool WaitMillisecondsShouldAbort(int ms)
        {
            // This is a single sleep followed by one abort check, used for the short 20 ms polls.
            System.Threading.Thread.Sleep(ms);

            if (abortThread)
                return true;

            return false;
        }
        #endregion Private Methods


    }
}
