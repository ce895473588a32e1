/*
 * Runs scheduled email reports on one background thread that wakes about every 30 minutes, or
 * sooner after ForceSend. Each pass walks servers, then sites, then users, then each user's
 * scheduled reports. Every report is checked against the site's local time, a daily send time and
 * its daily, weekly or monthly frequency. When one is due and yesterday's stats exist, it is
 * rendered and sent, and its last-sent time is saved on the user. The static _isRunning flag is
 * shared by the loop, the waits and every TakeWhile, so Stop takes effect between items or within
 * a second of a wait.
 */
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.Utility;
using RalveLia.Config.Utility.Logging;
using EvbeDex.Common;
using EvbeDex.Common.Licensing.Models;
using EvbeDex.Common.Logging;
using EvbeDex.Common.Utilities.TimeZone;
using SSWeb.HelperClasses.Email;
using SSWeb.HelperClasses.Licensing;
using SSWeb.HelperClasses.Reports;
using SSWeb.HelperClasses.Utility; using Log = RalveLia.Config.Utility.Logging.Log;
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Threading;
using TimeZoneInfo = EvbeDex.Common.Utilities.TimeZone.TimeZoneInfo;

namespace SSWeb.HelperClasses.BackgroundTasks
{
    /// <summary>
    /// Background thread used for processing scheduled email reports.
    /// </summary>
    public static class EmailReportThread
    {
        private static Thread _runThread = null;
        /// <summary>
        /// Set by ForceSend and read once per minute during the long wait, so a forced pass starts
        /// within about a minute.
        /// </summary>
        private static bool _forceSend;
        /// <summary>
        /// Set true only once DoWork begins, and cleared by Stop. Every loop and wait polls it, so
        /// clearing it ends the thread at its next check and does not interrupt the thread.
        /// </summary>
        private static bool _isRunning;

        /// <summary>
        /// Forces the send thread to release the loop and iterate through the reports immediately
        /// </summary>
        public static void ForceSend()
        {
            // Only ends the current 30-minute wait; the flag is cleared right after the next send
            // pass.
            _forceSend = true;
        }

        /// <summary>
        /// Start background thread
        /// </summary>
        public static void Start()
        {
            // Start does not check for a running thread, so each call creates a separate worker
            // loop.
            _runThread = new Thread(DoWork);
            _runThread.IsBackground = true;
            _runThread.Name = "ScheduledEmailReports";
            _runThread.Start();
        }

        /// <summary>
        /// Stop background thread
        /// </summary>
        public static void Stop()
        {
            // The worker sees this within a second if it is waiting, or at the next TakeWhile if
            // it is sending. Stop does not wait for the thread to exit.
            _isRunning = false;

            _runThread = null;
        }

        #region Thread Methods

        /// <summary>
        /// Main processing thread.
        /// </summary>
        private static void DoWork()
        {
            try
            {
                _isRunning = true;
                // A 15-second delay before the first pass; a Stop during this delay ends the
                // thread without sending anything.
                if (WaitSecondsShouldAbort(15))
                    return;

                while (_isRunning)
                {
                    try
                    {
                        Log.EmailReports.Add("email thread started", LogLevels.Success);
                        // A pass sends reports only for the Free edition or a license limited to
                        // one site; otherwise the loop just logs and waits.
                        if(LicensingHelper.Edition == EditionType.Free || LicensingHelper.ProductLicense.MaxSites == 1)
                            SendReports();

                        _forceSend = false;

                        // Waits up to 30 minutes as thirty one-minute waits, so both Stop and
                        // ForceSend are noticed between minutes.
                        for (int j = 0; j < 30; j++)
                        {
                            if (WaitSecondsShouldAbort(60))
                                return;

                            if (_forceSend)
                                break;
                        }
                    }
                    catch (Exception ex)
                    {
                        // Thread aborts are not logged as failures here; other errors are logged
                        // before the retry delay.
                        if (!(ex is ThreadAbortException))
                            Log.EmailReports.AddException(ex, LogLevels.FatalError);

                        // After an unexpected error the loop backs off for two minutes before
                        // trying a new pass.
                        if (WaitSecondsShouldAbort(120))
                            return;
                    }
                    Log.EmailReports.Add("email thread ended", LogLevels.Success);
                }
            }
            catch (Exception ex)
            {
                Log.EmailReports.AddException(ex, LogLevels.FatalError);
            }
        }

        /// <summary>Sends the reports.</summary>
        private static void SendReports()
        {
            ConfigSettings settings = AppConfigFile.Settings;
            // Servers go in ascending ID order, and TakeWhile stops enumerating as soon as
            // _isRunning goes false.
            foreach (var server in AppConfigFile.GetAllServers().OrderBy(p => p.ID).TakeWhile(p => _isRunning))
                ProcessServer(settings, server.ID);
        }

        /// <summary>
        /// Catches errors per server so that one failing server does not block the servers after it
        /// in this pass.
        /// </summary>
        private static void ProcessServer(ConfigSettings settings, int serverID)
        {
            try
            {
                // An inactive server is skipped for this pass only and is checked again on the
                // next one.
                if (!ServiceCheck.IsServerActive(serverID))
                {
                    string msg = String.Format("Server ID {0} is unresponsive.  Will try again later.", serverID);
                    Log.EmailReports.Add(msg, LogLevels.Success);
                    if (settings.EmailReportsSendErrorEmails)
                        MiscFunctions.SendErrorEmail(String.Format("Email Report Error - Server {0}", serverID), msg);
                    return;
                }

                foreach (var site in ConfigSite.GetAllForServer(serverID).OrderBy(p => p.ID).TakeWhile(p => _isRunning))
                    ProcessSite(settings, serverID, site);
            }
            catch (Exception ex)
            {
                if (!(ex is ThreadAbortException))
                    RecordException(ex, settings, serverID);
            }
        }

        private static void ProcessSite(ConfigSettings settings, int serverId, ConfigSite site)
        {
            try
            {
                ConfigSiteSettings config = ConfigSiteSettings.GetOne(site.ID);
                // The site's time zone is resolved once here and shared by every user and report
                // of the site.
                TimeZoneInfo tz = TimeZoneImporter.GetValidTimeZone(config.TimeZoneIndex, true);
                foreach (var user in ConfigUser.GetAllForSite(site.ID).OrderBy(p => p.UserName).TakeWhile(p => _isRunning))
                    ProcessUser(settings, serverId, site, user, tz);
            }
            catch (Exception ex)
            {
                if (!(ex is ThreadAbortException))
                    RecordException(ex, settings, serverId, site);
            }
        }

        private static void ProcessUser(ConfigSettings settings, int serverId, ConfigSite site, ConfigUser user, TimeZoneInfo tz)
        {
            // Scheduled custom reports whose custom report definition is gone are collected here.
            // They are removed after the loop, because removing them inside the foreach would
            // break the enumeration.
            List<ConfigScheduledReport> reportsToRemove = new List<ConfigScheduledReport>();
            foreach (var schReport in user.ScheduledReports)
            {
                try
                {
                    // This check keeps ProcessReport and GetEmailSubject from running for a custom
                    // report with no definition, since GetEmailSubject uses First and would throw.
                    if (schReport.ReportType.EqualsInvariant("custom"))
                    {
                        var customReport = user.CustomReports.FirstOrDefault(rpt => rpt.guid.EqualsInvariant(schReport.ReportID));
                        if (customReport == null)
                        {
                            reportsToRemove.Add(schReport);
                            continue;
                        }
                    }
                    ProcessReport(site, user, tz, schReport);
                }
                catch (Exception ex)
                {
                    // The catch is per report, so one failing report does not stop the user's
                    // other reports.
                    if (!(ex is ThreadAbortException))
                        RecordException(ex, settings, serverId, site);
                }
            }

            foreach (var r in reportsToRemove)
                user.ScheduledReports.Remove(r);
            if (reportsToRemove.Count > 0)
            {
                // The user is saved and the pause taken only when something was removed.
                user.Save();
                Thread.Sleep(settings.EmailReportsSleepTime);
            }
            // Sleep(0) yields the rest of the time slice between users.
            Thread.Sleep(0);
        }

        private static void ProcessReport(ConfigSite site, ConfigUser user, TimeZoneInfo tz, ConfigScheduledReport schReport)
        {
            // tz calculations
            DateTime dtSiteLocalTimeNow = tz.ConvertFromUtc(DateTime.UtcNow, true);
            // Both times are converted to site local time so that the date, week and month checks
            // use the site's calendar.
            DateTime dtSiteLocalTimeSentLast = tz.ConvertFromUtc(schReport.DateLastSentUTC, true);

            DateTime? configuredSendTime = AppConfigFile.Settings.CustomReportSendTime;
            // The send time is a time of day on the site's current date, taken from the configured
            // time or 04:00 by default. With 06:30 configured, a site time of 06:10 returns early
            // and 06:45 goes on to the frequency checks.
            DateTime sendTime = configuredSendTime.HasValue ? new DateTime(dtSiteLocalTimeNow.Year, dtSiteLocalTimeNow.Month, dtSiteLocalTimeNow.Day, configuredSendTime.Value.Hour, configuredSendTime.Value.Minute, configuredSendTime.Value.Second) : new DateTime(dtSiteLocalTimeNow.Year, dtSiteLocalTimeNow.Month, dtSiteLocalTimeNow.Day, 4, 0, 0);
            // don't send too early!
            if (dtSiteLocalTimeNow <= sendTime)
                return;

            // daily email
            if (schReport.Frequency == 1 && dtSiteLocalTimeSentLast.Date != dtSiteLocalTimeNow.Date)
            {
                // A due report is not marked sent when data is missing, so it is tried again on
                // each later pass.
                if (!IsDataAvailable(site, dtSiteLocalTimeNow))
                    return;

                // DateLastSentUTC is set only after SendRpt returns. If sending throws, the report
                // stays due and is retried next pass. Frequency values other than 1, 7 or 30 never
                // send.
                SendRpt(schReport, user, site, "Daily", tz.Index);
                schReport.DateLastSentUTC = DateTime.UtcNow;
                user.Save();
            }

            // weekly report
            else if (schReport.Frequency == 7 && DifferentWeek(dtSiteLocalTimeNow, dtSiteLocalTimeSentLast))
            {
                // Same data check as the daily branch; a weekly report is due when the
                // Sunday-based week differs from the week of the last send.
                if (!IsDataAvailable(site, dtSiteLocalTimeNow))
                    return;

                SendRpt(schReport, user, site, "Weekly", tz.Index);
                schReport.DateLastSentUTC = DateTime.UtcNow;
                user.Save();
            }

            // monthly report
            else if (schReport.Frequency == 30 && DifferentMonth(dtSiteLocalTimeNow, dtSiteLocalTimeSentLast))
            {
                // Same data check as the daily branch; a monthly report is due when the calendar
                // month or year differs from the last send.
                if (!IsDataAvailable(site, dtSiteLocalTimeNow))
                    return;

                SendRpt(schReport, user, site, "Monthly", tz.Index);
                schReport.DateLastSentUTC = DateTime.UtcNow;
                user.Save();
            }

        }

        /// <summary>
        /// Data counts as available only if the latest stats date is on or after yesterday's
        /// midnight in site time. If the site date is day D, data dated D-1 or later passes and
        /// older data is logged and refused.
        /// </summary>
        private static bool IsDataAvailable(ConfigSite site, DateTime dtNowSite)
        {
            SiteDateInformation dates = MiscFunctions.GetStatsDates(site.ID);
            if (!dates.DateLatestAvailable.HasValue)
                return false;

            if (dates.DateLatestAvailable.HasValue && dates.DateLatestAvailable >= dtNowSite.Date.AddDays(-1))
                return true;

            Log.EmailReports.Add("A scheduled email report was attempted but no data was available.  Will try again later", LogLevels.Success);
            return false;
        }

        /// <summary>
        /// Function to render and send a report to the user
        /// </summary>
        /// <param name="schReport">Report info</param>
        /// <param name="user">User object</param>
        /// <param name="site">The site</param>
        /// <param name="subjectTag">Daily, Weekly or Monthly</param>
        /// <param name="timeZoneIndex">The time zone of the site</param>
        private static void SendRpt(ConfigScheduledReport schReport, ConfigUser user, ConfigSite site, string subjectTag, int timeZoneIndex)
        {
            // Frequency 30 and 7 map to their names and any other value is logged as Daily.
            string freqString = schReport.Frequency == 30 ? "Monthly" : schReport.Frequency == 7 ? "Weekly" : "Daily";
            string logMsg =
                string.Format("Sending Report - Site:{0}, User:{1}, reportConfigId:{2}, ",
                              user.SiteID, user.UserName, schReport.GUID) +
                string.Format("Report:{0}, Frequency:{1}, To:{2}",
                              schReport.ReportID,
                              freqString,
                              schReport.ToAddress);

            Log.EmailReports.Add(logMsg, LogLevels.Success);

            // The thread's cultures are saved first, because the override below changes them for
            // the whole thread and they must be restored after the send.
            CultureInfo origCulture = Thread.CurrentThread.CurrentCulture;
            CultureInfo origCultureUi = Thread.CurrentThread.CurrentUICulture;
            if (schReport.LanguageOverride.HasValue())
            {
                try
                {
                    // Culture sets formatting and UICulture sets resource language, so both are
                    // switched to render the report in the override language.
                    Thread.CurrentThread.CurrentCulture = GetSpecificCulture(schReport.LanguageOverride);
                    Thread.CurrentThread.CurrentUICulture = GetSpecificCulture(schReport.LanguageOverride);
                }
                catch
                {
                    try
                    {
                        // If a specific culture can't be built, only the UI language falls back to
                        // the neutral part before the dash, as in "fr" from "fr-XX". A failure
                        // here is logged and the report is sent in whatever culture the thread
                        // holds.
                        Thread.CurrentThread.CurrentUICulture = new CultureInfo(schReport.LanguageOverride.Split('-')[0]);
                    }
                    catch (Exception e)
                    {
                        Log.EmailReports.AddException(e, LogLevels.FatalError);
                    }
                }
            }

            // The report renders with the scheduled user's stored credentials and an account
            // marked as signed in. The password is trimmed of surrounding whitespace.
            EmailReportBase rpt = new EmailReportBase
                                      {
                                          ToAddress = schReport.ToAddress,
                                          CcAddress = schReport.CCAddress,
                                          Subject = GetEmailSubject(user, schReport, subjectTag, site.Name),
                                          Message = schReport.Message,
                                          ShowCharts = schReport.ShowCharts,
                                          EmailFormat = schReport.EmailFormat,
                                          ReportRequestData = GetCustomReportRequestData(schReport, site, user, timeZoneIndex),
                                          CurrentUser = user,
                                          CurrentSite = site,
                                          Renderer = new ReportRenderer(user, site),
                                          ActiveAccount = new Authentication
                                                              {
                                                                  Authenticated = true,
                                                                  SiteID = site.ID,
                                                                  SiteName = site.Name,
                                                                  Username = user.UserName,
                                                                  Password = user.Password.Trim()
                                                              }
                                      };
            try
            {
                rpt.DoSend();
            }
            finally
            {
                // Cultures are restored whether DoSend returns normally or throws.
                if (schReport.LanguageOverride.HasValue())
                {
                    Thread.CurrentThread.CurrentCulture = origCulture;
                    Thread.CurrentThread.CurrentUICulture = origCultureUi;
                }
            }
        }

        /// <summary>
        /// The subject override is returned as it is. Otherwise a site name over 30 characters is
        /// cut to 27 plus "..." (30 characters), and the subject reads "Site - [Weekly] Report
        /// name".
        /// </summary>
        private static string GetEmailSubject(ConfigUser user, ConfigScheduledReport schReport, string subjectTag,
                                              string sitename)
        {
            if (schReport.SubjectOverride.HasValue())
                return schReport.SubjectOverride;

            if (sitename.Length > 30)
                sitename = sitename.Substring(0, 27) + "...";

            // A custom report takes its name from the user's definition, and a built-in report
            // takes its name from a global resource keyed "@ReportItem_" plus its ID.
            var reportName = schReport.ReportType.EqualsInvariant("custom")
                                 ? user.CustomReports.First(
                                     rpt => rpt.guid.EqualsInvariant(schReport.ReportID)).name
                                 : ResourceManager.GetGlobalResourceStringNoReplaceIfNotPresent("@ReportItem_" +
                                                                                                schReport.ReportID);
            return string.Format(@"{0} - [{1}] {2}", sitename, subjectTag, reportName);
        }

        /// <summary>
        /// The request is always built as a Custom report type. Row count comes from the user's
        /// default and the site's time zone index is passed through.
        /// </summary>
        private static ReportRequestInfo GetCustomReportRequestData(ConfigScheduledReport schReport, ConfigSite site, ConfigUser user, int timeZoneIndex)
        {
            CustomReport reportConfig = ReportHelper.GetCustomReport(schReport.ReportID, user);

            var reportSettings = new ReportSettings
                                     {
                                         ReportItemId = schReport.ReportID,
                                         MaxRows = user.DefaultRowCount,
                                     };

            var result = new ReportRequestInfo
                             {
                                 ReportType = ReportTypes.Custom,
                                 TheReportSettings = reportSettings,
                                 MultiReportSettings = ReportSettings.GetReportSettings(reportConfig, reportSettings, user, site, true),
                                 TimeZoneIndex = timeZoneIndex
                             };
            return result;
        }

        /// <summary>
        /// The wait runs in one-second sleeps so a Stop is seen within about a second. It returns
        /// true when the thread should exit.
        /// </summary>
        private static bool WaitSecondsShouldAbort(int seconds)
        {
            for (int i = 0; i < seconds; i++)
            {
                if (!_isRunning)
                    break;

                Thread.Sleep((1).Seconds());
            }
            return !_isRunning;
        }

        /// <summary>
        /// CreateSpecificCulture rejects some names, such as neutral ones it can't map. The
        /// fallback then builds the culture directly, and if that also fails the exception goes to
        /// the caller's catch.
        /// </summary>
        private static CultureInfo GetSpecificCulture(string lang)
        {
            try { return CultureInfo.CreateSpecificCulture(lang); }
            catch (ArgumentException) { return new CultureInfo(lang); }
        }

        /// <summary>
        /// A same-numbered month in another year also counts as different, so a report last sent a
        /// year ago to the month is still due.
        /// </summary>
        private static bool DifferentMonth(DateTime dtNow, DateTime dt2)
        {
            return dtNow.Month != dt2.Month ||
                dtNow.Year != dt2.Year;
        }

        /// <summary>
        /// <para>
        /// Determines if a week hase passed since the previous date.
        /// This should always be true for the first time this is run
        /// based on dt2 being set to the minimum DateTime value.
        /// </para>
        /// <para>
        /// Assumes weeks run from Sunday to Saturday.
        /// </para>
        /// </summary>
        private static bool DifferentWeek(DateTime dtNow, DateTime dt2)
        {
            try
            {
                if (dt2 == DateTime.MinValue)
                    return true;

                // Each date is moved back to its week's Sunday, and the two dates are in the same
                // week only when those Sundays match.
                DateTime sundayNow = dtNow.Date.BackToWeekday(DayOfWeek.Sunday);
                DateTime sundayTwo = dt2.Date.BackToWeekday(DayOfWeek.Sunday);

                return (sundayNow != sundayTwo);
            }
            catch (Exception ex)
            {
                Log.EmailReports.Add("Exception  caught in DifferentWeek", LogLevels.FatalError);
                Log.EmailReports.AddException(ex, LogLevels.FatalError);
                Log.EmailReports.Add(string.Format("dtNow: {0} - dt2: {1}", dtNow, dt2), LogLevels.FatalError);
                // On an error the report is treated as not due, so a bad date only delays the send
                // rather than stopping the pass.
                return false;
            }
        }

        /// <summary>Records a formatted exception</summary>
        private static void RecordException(Exception ex, ConfigSettings settings, int serverId, ConfigSite site = null, ConfigUser user = null, ConfigScheduledReport rpt = null)
        {
            var result = new StringBuilder();
            result.AppendFormat("Exception Processing: Server {0}", serverId);
            if (site != null) result.AppendFormat(", Site {0}", site.ID);
            if (user != null) result.AppendFormat(", User {0}", user.UserName);
            if (rpt != null) result.AppendFormat(", Report {0}", rpt.ReportID);
            // The exception text, plus its inner exception if any, is put on a new line, and each
            // following line is indented two spaces so it reads as one entry in the log.
            result.AppendFormat("\r\n{0}", (ex.InnerException != null ? ex + "\r\n" + ex.InnerException : ex.ToString()).Replace("\n", "\n  "));

            Log.EmailReports.Add(result.ToString(), LogLevels.Success);

            // The same text is emailed when error emails are enabled in settings.
            if (settings.EmailReportsSendErrorEmails)
                MiscFunctions.SendErrorEmail("Email Report Error", result.ToString());
        }

        #endregion
    }
}
