/*
 * Keeps the product license activated and raises in-app reminders about license state, on a
 * background thread. Start launches Run, which loads a saved next-check time and then wakes about
 * once a minute. When a leased license is due, Run reactivates it, saves the new time and, on
 * failure, emails the configured address. Every wake-up also calls UpgradeProtectionReminder,
 * which acts only once _nextCheckTime has passed: it pulls server reminders, moves _nextCheckTime
 * on by license kind, posts expiration reminders, reports stats and checks for revocation.
 * _nextCheckTime is the state both paths share.
 */
using System;
using System.Linq;
using System.Net.Mail;
using System.Reflection;
using System.Threading;
using RalveLia.Config;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.Events;
using RalveLia.Config.Utility.Logging;
using SSWeb.HelperClasses.Licensing;
using EvbeDex.Common.Licensing;
using EvbeDex.Common.Licensing.Models;

namespace SSWeb.HelperClasses.BackgroundTasks
{
    public class LeaseCheckThread
    {
        /// <summary>
        /// Each access calls the AppConfigFile.Settings getter; this class caches nothing.
        /// </summary>
        private ConfigSettings GlobalVariables
        {
            get
            {
                return AppConfigFile.Settings;
            }
        }

        #region RunCode
        /// <summary>
        /// One day is the interval after a good check-in, or after any check-in for free, owned or
        /// trial licenses.
        /// </summary>
        readonly TimeSpan _recheckInterval = 1.Days();
        /// <summary>
        /// One hour is the interval after a failed lease refresh in CheckLeaseLicense.
        /// </summary>
        readonly TimeSpan _recheckIntervalBadLease = 1.Hours();
        /// <summary>
        /// Starts at the current time, so both paths are due at once unless LoadNextCheckTime finds
        /// a stored value.
        /// </summary>
        private DateTime _nextCheckTime = DateTime.UtcNow;
        /// <summary>
        /// This is static, so the first UpgradeProtectionReminder call in the process sets it and
        /// all instances share it.
        /// </summary>
        private static DateTime? _dateStartedUtc;
        /// <summary>
        /// Stop clears this flag, and Run's outer loop and its one-second sleep loop both test it.
        /// </summary>
        private bool _isRunning;
        private Thread _runThread;

        /// <summary>
        /// Start running the thread
        /// </summary>
        public void Start()
        {
            _runThread = new Thread(Run)
            {
                IsBackground = true,
                Name = "LeaseCheck"
            };
            _runThread.Start();
        }

        /// <summary>
        /// Stop running the thread
        /// </summary>
        public void Stop()
        {
            _isRunning = false;
            _runThread = null;
        }

        private void Run()
        {
            try
            {
                _isRunning = true;

                // Wait here just to make sure there's some time before the whole system is started up
                Thread.Sleep(1.Seconds());

                // A missing, empty or unparseable stored value leaves _nextCheckTime at its
                // initial value, so the first lease check is due immediately.
                LoadNextCheckTime();

                while (_isRunning)
                {
                    // Check the time to see if we need to update the lease activation
                    if (LicensingHelper.ProductLicense.IsLeasedLicense && _nextCheckTime <= DateTime.Now)
                    {
                        // Save the next check time
                        if (CheckLeaseStatus())
                        {
                            // If it was activated next check is tomorrow
                            _nextCheckTime = DateTime.Now.AddDays(1);
                        }
                        else
                        {
                            // If it failed next check is in an hour
                            _nextCheckTime = DateTime.Now.AddHours(1);
                            // A failure retries in an hour and may email. Once an email for the
                            // current expiration date has gone out, SendNotification sends no
                            // more, so hourly failures do not mean hourly emails.
                            SendNotification();
                        }
                        // Saving the time lets a restart resume the schedule instead of checking
                        // at once.
                        SaveNextCheckTime();
                    }

                    // Called on every wake-up whatever the license type; it does its work only
                    // when _nextCheckTime has passed.
                    UpgradeProtectionReminder();

                    // Sleep in windows for a bit so we will jump out as needed
                    for (var i = 0; (i < 60) && _isRunning; i++) // Only want to wake up once per minute
                    {
                        // Sixty one-second sleeps give a cycle of about a minute and still notice
                        // Stop within a second.
                        Thread.Sleep(1.Seconds());
                    }
                }
            }
            catch (Exception error)
            {
                // An exception that escapes the loop is logged and ends the thread for good.
                Log.SSWeb.AddException(error);
            }
        }

        /// <summary>
        /// load the next license check time from the config file
        /// </summary>
        private void LoadNextCheckTime()
        {
            // Any exception, including a parse failure, is swallowed and the current
            // _nextCheckTime is kept.
            try
            {
                ConfigSettings settings = AppConfigFile.Settings;
                string nextLeaseActivationTime = settings.NextLeaseAutomaticActivation;
                // SaveNextCheckTime wrote this string with the current culture's short date and
                // short time, and DateTime.Parse reads it back in the same culture.
                if (nextLeaseActivationTime.Length > 0)
                {
                    _nextCheckTime = DateTime.Parse(nextLeaseActivationTime);
                }
                AppConfigFile.Settings = settings;
            }
            catch
            {
            }
        }

        /// <summary>
        /// Save the next check time to the config file
        /// </summary>
        private void SaveNextCheckTime()
        {
            try
            {
                // Save the next check time
                ConfigSettings settings = AppConfigFile.Settings;
                // The short time pattern drops seconds, so the saved check time has minute
                // precision.
                settings.NextLeaseAutomaticActivation = string.Format("{0:d} {1:t}", _nextCheckTime, _nextCheckTime);
                AppConfigFile.Settings = settings;
            }
            catch
            {
            }
        }
        #endregion

        #region Utility

        /// <summary>
        /// Sends a notification of the failed lease activation
        /// </summary>
        private void SendNotification()
        {
            try
            {
                // Any exception below is swallowed and no email is recorded as sent.
                ConfigSettings settings = AppConfigFile.Settings;

                // Check the expiration date to see if we need to send notifications
                DateTime expirationDate = LicensingHelper.ProductLicense.ExpirationDate;
                string lastNotificationDateString = settings.LastLeaseExpirationNotificationDate;
                DateTime lastNotificationDate = DateTime.MinValue;
                if (lastNotificationDateString.Length > 0)
                    lastNotificationDate = DateTime.Parse(lastNotificationDateString);

                // Only the calendar day is compared, so the stored time of day does not matter.
                // With no stored value, DateTime.MinValue will not match a real expiration date.
                if (expirationDate.Year == lastNotificationDate.Year && expirationDate.Month == lastNotificationDate.Month && expirationDate.Day == lastNotificationDate.Day)
                {
                    // See if we've already sent a notification with this date -- if so, bail
                    return;
                }

                // Need to send a lease expiration notification for this lease expiration date
                string smtpServer = settings.DefaultSMTPServer;
                // The notification goes to the configured From address, not to a separate
                // recipient setting.
                string recipient = settings.FromEmailAddress;

                // Returning here leaves LastLeaseExpirationNotificationDate unchanged.
                if (smtpServer.Length == 0)
                {
                    // If they don't have a mail server we can't tell them anything, but we shouldn't keep trying the same day so return
                    return;
                }

                // Try to send and only update last notification if it's successful
                if (SendLeaseExpirationNotification(smtpServer, recipient, expirationDate))
                    settings.LastLeaseExpirationNotificationDate = expirationDate.ToShortDateString() + " " + expirationDate.ToShortTimeString();
                // Settings are written back even when the send failed. In that case the date is
                // unchanged, and the next failed lease check tries the email again.
                AppConfigFile.Settings = settings;
            }
            catch
            {
            }
        }

        /// <summary>
        /// Attempts to send an email notifying the user of a failed lease activation
        /// </summary>
        /// <param name="smtpServer">The SMTP server to use</param>
        /// <param name="recipient">The recipient of the message</param>
        /// <param name="expirationDate">The expiration date to use in the message</param>
        /// <returns>True for success, else false</returns>
        private bool SendLeaseExpirationNotification(string smtpServer, string recipient, DateTime expirationDate)
        {
            try
            {
                // No port or credentials are set beyond SmtpClient's defaults. Any exception from
                // construction or Send becomes a false return.
                SmtpClient smtpClient = new SmtpClient(smtpServer);
                string senderAddress = "noreply@mailer.example";
                string subject = "Lease expiration notification";
                string body = string.Format("The lease for RalveLia is set to expire on {0:d}", expirationDate);
                smtpClient.Send(senderAddress, recipient, subject, body);
            }
            catch
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Tries to check the lease status
        /// </summary>
        /// <returns>True for success, false for failure</returns>
        private bool CheckLeaseStatus()
        {
            // Makes up to three tries, but only an exception leads to another try; a non-OK result
            // breaks out at once. LastActivationResult keeps the outcome of the last try made, and
            // settings are written back once, after the loop.
            bool success = false;
            ConfigSettings settings = AppConfigFile.Settings;
            for (int tryIndex = 0; tryIndex < 3; tryIndex++)
            {
                try
                {
                    ActivationInputs activationInputs = new ActivationInputs
                    {
                        AuthEmail = "xxxxxx@xxxxxx.com",
                        AuthPassword = "xxxxxx",
                        LicenseKey = LicensingHelper.ProductLicense.LicenseKey,
                        MasterProductName = "RALVELIA",
                        MachineName = Environment.MachineName.ToUpper(),
                        ProductVersion = Assembly.GetExecutingAssembly().GetName().Version
                    };

                    LicensingManager licensingManager = new LicensingManager();

                    // Try to activate
                    ActivationResult activateResult = licensingManager.Activate(activationInputs);

                    // A non-OK result is a definite answer from Activate, so it is recorded and
                    // not retried.
                    if (activateResult.ResultCode != ActivationResultCodes.OK)
                    {
                        settings.LastActivationResult = "Error: " + activateResult.ResultMessage;
                        break;
                    }

                    // On OK, the refreshed keys are stored in LicensingHelper and the friendly
                    // name is refreshed before the loop ends.
                    success = true;
                    settings.LastActivationResult = "Success";

                    // Don't rely on the license stored in memory; always grab the refreshed ConfigSettings version
                    LicensingHelper.CurrentLicenseKey = activateResult.LicenseData.LicenseKey;
                    LicensingHelper.CurrentActivationKey = activateResult.LicenseData.EncryptedActivationKey;
                    LicensingHelper.CurrentActivationSignature = activateResult.LicenseData.ActivationSignature;

                    CustomPage.RefreshApplicationFriendlyName();
                    break;
                }
                catch (Exception error)
                {
                    settings.LastActivationResult = string.Format("Error: {0}", error.Message);
                }
            }
            AppConfigFile.Settings = settings;
            return success;
        }

        private void UpgradeProtectionReminder()
        {
            try
            {
                if (_dateStartedUtc == null)
                    _dateStartedUtc = DateTime.UtcNow;

                // Check the time to see if we need to perform the check-in.
                if (_nextCheckTime < DateTime.UtcNow && LicensingHelper.IsStatsCallbackEnabled)
                {
                    License license = LicensingHelper.ProductLicense;

                    // Runs before the license-kind checks, so server reminders are posted even for
                    // free licenses.
                    GetNewReminders(license);

                    if (LicensingHelper.IsFree)
                    {
                        CheckFreeLicense();
                    }
                    else
                    {
                        // Check the owned license
                        if (license.IsOwnedLicense)
                        {
                            // Owned, leased and trial checks are independent ifs, so a license
                            // with more than one flag runs each; a failed lease check then leaves
                            // the one-hour interval only if no later branch overwrites it.
                            CheckOwnedLicense();
                        }

                        // Check the lease license
                        if (license.IsLeasedLicense)
                        {
                            CheckLeaseLicense(license);
                        }

                        // Check the trial license
                        if (license.IsTrialLicense)
                        {
                            CheckTrialLicense();
                        }

                        // Check the expiration dates for notification
                        int licenseDaysRemaining = (int)license.ExpirationDate.Subtract(DateTime.Now).TotalDays;
                        // The year check skips expiration dates set far in the future
                        if (license.ExpirationDate.Year < 3000 && licenseDaysRemaining <= 3 && licenseDaysRemaining >= 0)
                        {
                            new EventReminderEntity
                                {
                                    BodyText = string.Format(GlobalStrings.Event_LicenseExpirationDesc, "RalveLia", licenseDaysRemaining + 1),
                                    SnoozeTimeUTC = null,
                                    Subject = GlobalStrings.Event_LicenseExpiration,
                                    TimeOccurredUTC = DateTime.UtcNow
                                }.Save(Authentication.CurrentUser);
                        }

                        // The year check skips expiration dates set far in the future
                        int upgradeDaysRemaining = (int)license.UpgradeProtectionExpiresUtc.Subtract(DateTime.UtcNow).TotalDays;
                        // The upgrade window is 45 days. With 15 to 45 days left, a reminder is
                        // posted at each check-in. With 14 or fewer, one is posted only if the
                        // last recorded reminder is earlier than 14 days before expiry, so
                        // crossing that mark gives one more reminder.
                        if (license.UpgradeProtectionExpiresUtc.Year < 3000 && upgradeDaysRemaining <= 45 && upgradeDaysRemaining >= 0)
                        {
                            bool notify = true;
                            if (upgradeDaysRemaining <= 14)
                            {
                                if (GlobalVariables.DateUpgradeProtectionReminderOccurredUTC >= license.UpgradeProtectionExpiresUtc.AddDays(-14))
                                {
                                    // Already notified, don't keep notifying
                                    notify = false;
                                }
                            }

                            if (notify)
                            {
                                new EventReminderEntity
                                {
                                    BodyText = string.Format(GlobalStrings.Event_UpgradeExpirationDesc, license.UpgradeProtectionExpiresUtc.ToLocalTime().Date.ToMediumString()),
                                    SnoozeTimeUTC = null,
                                    Subject = GlobalStrings.Event_UpgradeExpiration,
                                    TimeOccurredUTC = DateTime.UtcNow
                                }.Save(Authentication.CurrentUser);

                                // Records the time that the 14-day test above compares against.
                                GlobalVariables.DateUpgradeProtectionReminderOccurredUTC = DateTime.UtcNow;
                            }
                        }
                    }

                    // Stats and the revocation check run at every gated check-in, for free
                    // licenses as well.
                    ReportStats(license);

                    CheckLicenseRevocation(license);
                }
            }
            catch (Exception)
            {
                // NoOp
            }
        }

        private void GetNewReminders(License lic)
        {
            DailyCallbackOutputs output = CallbackApiClient.PerformCallback(
            new DailyCallbackInputs()
            {
                LicenseKey = lic.LicenseKey,
                MachineName = lic.MachineName,
                Servers = ConfigServer.GetAll().Length,
                Domains = ConfigSite.GetAll().Length,
                ActivationString = LicensingHelper.CurrentActivationKey,
                Version = Assembly.GetExecutingAssembly().GetName().Version.ToString(3),
                MasterProduct = "ralvelia"
            },
            null);

            // A null output, a false Result or a missing reminder list leaves nothing to add.
            if (output == null || !output.Result || output.Reminders == null)
                return;


            foreach (DailyCallbackReminder reminder in output.Reminders)
            {
                // ExternallyFiredReminderIDs removes duplicates across callbacks. The ID is added
                // in finally, so a reminder whose Save throws still counts as fired and is not
                // posted again.
                if (!GlobalVariables.ExternallyFiredReminderIDs.Contains(reminder.ReminderId))
                {
                    try
                    {
                        new EventReminderEntity
                        {
                            TimeOccurredUTC = DateTime.UtcNow,
                            Subject = reminder.Subject,
                            BodyText = reminder.Body,
                            SnoozeTimeUTC = null
                        }.Save(Authentication.CurrentUser);
                    }
                    catch { }
                    finally
                    {
                        GlobalVariables.ExternallyFiredReminderIDs.Add(reminder.ReminderId);
                    }
                }
            }
        }

        [SmartAssembly.Attributes.ObfuscateControlFlow]
        private void CheckLicenseRevocation(License lic)
        {
            try
            {
                // On revocation, the admin is alerted first, then each current key and method in
                // LicensingHelper is emptied and the friendly name is refreshed. A conflict
                // warning only alerts. Exceptions from either API call are logged, not rethrown.
                if (ActivationApiClient.IsLicenseRevoked(lic.LicenseKey))
                {
                    ActivationLogger("License deactivated due to revocation");
                    AlertAdmin();

                    LicensingHelper.CurrentLicenseKey = "";
                    LicensingHelper.CurrentActivationKey = "";
                    LicensingHelper.CurrentActivationSignature = "";
                    LicensingHelper.CurrentActivationKeyMethod = "";
                    LicensingHelper.CurrentActivationSignatureMethod = "";

                    RefreshApplicationFriendlyName();
                }
                else if (ActivationApiClient.IsLicenseWarnedOfConflict(lic.LicenseKey))
                {
                    AlertAdmin();
                }
            }
            catch (Exception e)
            {
                ActivationLogger(e.ToString());
            }
        }

        private void RefreshApplicationFriendlyName()
        {
            CustomPage.RefreshApplicationFriendlyName();
        }

        private void AlertAdmin()
        {
            try
            {
                string subject = GlobalStrings.LicenseConflictSubject;
                string message = GlobalStrings.LicenseConflictMessage;
                // Revocation and conflict warnings share this message, and a failing Save is
                // ignored.
                message += "\r\n\r\n" + GlobalStrings.ContactEvbeDex;

                new EventReminderEntity
                {
                    BodyText = message,
                    SnoozeTimeUTC = null,
                    Subject = subject,
                    TimeOccurredUTC = DateTime.UtcNow
                }.Save(Authentication.CurrentUser);
            }
            catch { }
        }

        private void ReportStats(License lic)
        {
            CallbackApiClient.PerformCallback(
            new DailyCallbackInputs()
            {
                LicenseKey = lic.LicenseKey,
                MachineName = lic.MachineName,
                Servers = ConfigServer.GetAll().Length,
                Domains = ConfigSite.GetAll().Length,
                ActivationString = LicensingHelper.CurrentActivationKey,
                Version = Assembly.GetExecutingAssembly().GetName().Version.ToString(3),
                MasterProduct = "ralvelia"
            },
            null);
        }

        private void CheckLeaseLicense(License lic)
        {
            // Re-tests the conditions so the method does nothing unless the lease is due. It then
            // sets _nextCheckTime one day ahead on success or one hour ahead on failure.
            if (!lic.IsLeasedLicense || _nextCheckTime >= DateTime.UtcNow)
                return;

            bool success = CheckLeaseStatus(lic);
            _nextCheckTime = DateTime.UtcNow.Add(success ? _recheckInterval : _recheckIntervalBadLease);
        }

        private void CheckFreeLicense()
        {
            // Free, owned and trial licenses only move the next check-in one interval ahead.
            _nextCheckTime = DateTime.UtcNow.Add(_recheckInterval);
        }

        private void CheckOwnedLicense()
        {
            _nextCheckTime = DateTime.UtcNow.Add(_recheckInterval);
        }

        private void CheckTrialLicense()
        {
            _nextCheckTime = DateTime.UtcNow.Add(_recheckInterval);
        }

        private bool CheckLeaseStatus(License lic)
        {
            bool success = false;
            // Unlike the parameterless overload, this one retries non-OK results as well, so it
            // can make up to three RefreshActivation calls. Each try is logged, and
            // LastActivationResult ends with the last try's outcome.
            for (int tryIndex = 0; tryIndex < 3; tryIndex++)
            {
                try
                {
                    ActivationLogger(string.Format("Checking lease license - try {0}", tryIndex + 1));

                    ActivationResult activateResult = LicensingHelper.RefreshActivation();

                    if (activateResult.ResultCode == ActivationResultCodes.OK)
                    {
                        ActivationLogger("Success");
                        GlobalVariables.LastActivationResult = "Success";
                        success = true;
                        break;
                    }
                    else
                    {
                        ActivationLogger("Failed: " + activateResult.ResultMessage);
                        GlobalVariables.LastActivationResult = string.Format("Error: {0}", activateResult.ResultMessage);
                    }
                }
                catch (Exception error)
                {
                    GlobalVariables.LastActivationResult = string.Format("Error: {0}", error.Message);
                }
            }
            return success;
        }

        private void ActivationLogger(string operationLog)
        {

            try
            {
                // Puts the local time as HH:mm:ss before the trimmed message and adds a blank line
                // after it.
                Log.SSWeb.Add(string.Format("{0:HH}:{0:mm}:{0:ss} {1}\r\n\r\n", DateTime.Now, operationLog.Trim()));
            }
            catch (Exception ex)
            {
                Log.SSWeb.AddException(ex);
            }

        }

        #endregion
    }
}
