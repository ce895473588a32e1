/*
 * Runs a background thread that, once a day, reports usage statistics to a remote activation
 * service and merges the reminders it returns, checks the product license for revocation and near
 * expiry, and refreshes cached product content at most weekly. Start creates the thread once; Run
 * waits 30 seconds, then does the daily work and wakes every five minutes until Stop clears
 * isRunning. Most of the work sits in catch blocks that discard exceptions. Reminders go to the
 * user returned by ConfigUser.GetOne(0, "Administrator").
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using RalveLia.Data;
using RalveLia.Data.Events;
using RalveLia.Config.Remoting.Interfaces; using RalveLia.Config.Remoting.POCO;
using RalveLia.Config;
using RalveLia.Config.Events;
using RalveLia.Config.Extensions;
using RalveLia.Config.V3;
using SSWeb.HelperClasses.Licensing;
using EvbeDex.Common;
using EvbeDex.Common.Text;
using EvbeDex.Web.WebServices;

namespace SSWeb.HelperClasses
{
	public class SendDailyData
	{
		private Thread runThread;
		/// <summary>
		/// Set true by Run after its start delay and false by Stop; both the outer loop and the
		/// sleep loop check it.
		/// </summary>
		private bool isRunning = false;
		private DateTime nextCheckTime = DateTime.MinValue;

        /// <summary>
        /// Starts the background worker
        /// </summary>
		public void Start()
		{
			// A second call does nothing once a thread exists, even if that thread has already
			// finished.
			if (runThread == null)
			{
				runThread = new Thread(new ThreadStart(Run));
				runThread.Start();
			}
		}

        /// <summary>
        /// Stops this background worker
        /// </summary>
		public void Stop()
		{
			isRunning = false;
		}

        /// <summary>
        /// Loop that will check once a day for new activation data, reminders, and licensing issues
        /// </summary>
		private void Run()
		{
			// The first run waits 30 seconds after start; setting nextCheckTime to now then makes
			// the daily work run on the first pass.
			Thread.Sleep(30000);

			isRunning = true;
			nextCheckTime = DateTime.Now;
			while (isRunning)
			{
				// Perform check once a day
				if (nextCheckTime <= DateTime.Now)
				{
					// After these three tasks the next check is set one day later; with
					// five-minute polling it can run up to about five minutes after that time.
					GetNewReminders();
                    PerformLicensingCheck();
                    UpdateSTContent();

					// Set next check time to 1 day from now
					nextCheckTime = DateTime.Now.AddDays(1);
				}

                // Sleep 5 minutes (300 seconds) before next run (looping for 1 second when not Disposed)
                for (var currentSleepAmount = 0; currentSleepAmount < 300; currentSleepAmount++)
                {
                    // Sleeping in one-second steps lets Stop end the wait within about a second;
                    // once isRunning is false the remaining iterations do nothing and the while
                    // loop exits.
                    if (isRunning)
                    {
                        Thread.Sleep(1000);
                    }
                }
			}
		}

		/// <summary>
		/// Sends daily statistics to the web server via a webservice call
		/// Adds late reminders to the reminders table (if there's something new since the last check)
		/// </summary>
		public static void GetNewReminders()
		{
			// Every exception is swallowed, so a failed call or a missing response leaves the
			// reminders unchanged.
			try
			{
				string activationUrl = EvbeDex.LicensingEx.License.GetActivationUrl(false, "vendor.example");
                EvbeDex.LicensingEx.License license = LicensingHelper.ProductLicense;
                // Sends the license key, machine name, counts of all servers and sites, the
                // activation key and the assembly version as major.minor.build.
                var statsLicenseStatisticsData = new EvbeDex.LicensingEx.StatsLicenseStatisticsData
                                                    {
                                                        licenseKey = license.LicenseKey,
                                                        machineName = license.MachineName,
                                                        servers = ConfigServer.GetAll().Length,
                                                        sites = ConfigSite.GetAll().Length,
                                                        activationString = LicensingHelper.CurrentActivationKey,
                                                        version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString(3),
                                                    };

				// The send is retried once if the first result reports failure; the second result
				// is used whatever it says.
				EvbeDex.LicensingEx.ActivationService.SendDataResult result = EvbeDex.LicensingEx.DailyStats.SendStatsLicenseStatistics(activationUrl, statsLicenseStatisticsData);

				// Try again if unsuccessful
				if (!result.Result)
					result = EvbeDex.LicensingEx.DailyStats.SendStatsLicenseStatistics(activationUrl, statsLicenseStatisticsData);

				bool saveConfig = false;

				// Load config file once
				ConfigSettings cfg = AppConfigFile.Settings;

				// Merge in reminders
				foreach (EvbeDex.LicensingEx.ActivationService.SendDataReminder srvReminder in result.Reminders)
				{
					// Reminder ids already in UsedReminderIdList are skipped, so each server
					// reminder is added only once across daily runs.
					if (!AppConfigFile.Settings.UsedReminderIdList.Contains(srvReminder.ReminderID))
					{
						ConfigUser adminUser = ConfigUser.GetOne(0, "Administrator");
						EventReminderEntity reminder = new EventReminderEntity
                                                       {
                                                           BodyText = srvReminder.body,
                                                           Subject = srvReminder.subject,
                                                       };
						
                        EventInterfaceHelper.AddManualSystemReminder(adminUser, reminder);
                        saveConfig = true;
                        // The id is recorded in the loaded settings, which are written back once
                        // after the loop and only if something was added.
                        cfg.UsedReminderIdList.Add(srvReminder.ReminderID);
					}
				}


				// Save the used reminder ids if any were added
				if (saveConfig)
					AppConfigFile.Settings = cfg;
			}
			catch
			{
			}
		}

        /// <summary>
        /// Free licenses get no checks. A revoked license ends the method early, so no expiry
        /// reminder is added on that run.
        /// </summary>
        private void PerformLicensingCheck()
        {
            // Don't ever show these for the free versions
            if (LicensingHelper.IsFree)
                return;

            ConfigUser adminUser = ConfigUser.GetOne(0, "Administrator");

            #region Check for revoked license

            //check whether the license key has been revoked
            try
            {
                bool licenseConflict = false;

                // Revocation is read from DNS TXT records under a name built from the license key;
                // each record is checked with Encryption.Verify against REVOKE plus the key, and
                // one match is enough.
                string zoneName = "LK" + LicensingHelper.CurrentLicenseKey + ".LKRL.vendor.example";
                string[] lines = DnsLib.TXTRecordLookup.GetTxtRecords(zoneName);

                foreach (string line in lines)
                {
                    if (Encryption.Verify("REVOKE" + LicensingHelper.CurrentLicenseKey, line))
                    {
                        licenseConflict = true;
                        break;
                    }
                }

                if (licenseConflict)
                {
                    EventReminderEntity ent = new EventReminderEntity();
                    ent.Subject = ResourceManager.GetGlobalResourceString("@LicenseConflictSubject");
                    ent.BodyText = ResourceManager.GetGlobalResourceString("@LicenseConflictMessage") + "\r\n\r\n" + ResourceManager.GetGlobalResourceString("@ContactEvbeDex");

                    EventInterfaceHelper.AddManualSystemReminder(adminUser, ent);

                    //remove activation
                    LicensingHelper.CurrentActivationKey = string.Empty;
                    // After the reminder, the activation key is cleared and the application
                    // friendly name refreshed.
                    CustomStatsPage.RefreshApplicationFriendlyName();

                    return;
                }
            }
            catch
            {
            }

            #endregion

            #region Pro Tryout end-time reminder creation

            try
            {
                DateTime licenseExpire = LicensingHelper.ProductLicense.ExpirationDate;

                // Beta builds use the beta expiration in place of the license's own date.
                if (LicensingHelper.IsBeta)
                    licenseExpire = LicensingHelper.BetaExpiration;

                if (licenseExpire > DateTime.Now)
                {
                    // A reminder is added only while expiry is in the future and less than three
                    // days away, so it repeats on each daily run inside that window.
                    if (licenseExpire < DateTime.Now.AddDays(3))
                    {
                        // Whole days are truncated and one is added: 1.5 days left gives 1 + 1 =
                        // 2, and 0.2 days gives 1.
                        int daysRemaining = (int)(licenseExpire - DateTime.Now).TotalDays + 1;

                        string body = string.Format(ResourceManager.GetGlobalResourceString("@LicenseConflictMessage"), LicensingHelper.ProductLicense.LicensePurchaseType.ToString(), daysRemaining);

                        EventReminderEntity ent = new EventReminderEntity();
                        ent.Subject = ResourceManager.GetGlobalResourceString("@LicenseConflictSubject");
                        ent.BodyText = body;

                        EventInterfaceHelper.AddManualSystemReminder(adminUser, ent);
                    }
                }
            }
            catch
            {
            }

            #endregion
        }

        /// <summary>
        /// Performs the StatsTools Content update check. Will only run once per week.
        /// </summary>
        private static void UpdateSTContent()
        {
            // Runs only when the last update, kept in UTC, is at least seven days old.
            if (Global.Content_LastUpdate.AddDays(7) > DateTime.UtcNow)
                return;

            var rnd = new Random();
            // Next(0, 50) picks a host number from 0 to 49 for the service address.
            int svr = rnd.Next(0, 50); 
            var url = string.Format("http://a{0}.vendor.example/ProductInfo.asmx", svr);

            try
            {
                var product = new ProductInfo();
                product.Url = url;
                var lines = new List<string>();
                lines.Add("MasterProductName=RalveLia");
                lines.Add("Version=" + EvbeDex.Web.Controls.ProductNameAndVersion.ProductVersion.ToString(3));

                // Get edition
                if (CustomPage.HasEnterpriseFunctionality)
                    lines.Add("Edition=Ent");
                else if (LicensingHelper.IsBeta && LicensingHelper.BetaExpiration > DateTime.UtcNow)
                    lines.Add("Edition=Beta");
                else if (LicensingHelper.IsFree)
                    lines.Add("Edition=Free");
                else
                    lines.Add("Edition=Pro");

                // The request lists product name, version and edition, where edition is chosen in
                // order: enterprise features, then an unexpired beta, then free, else Pro.
                var newVars = product.GetProductVariables(lines.ToArray());
                
                foreach (var line in newVars)
                {
                    // Splits on the first = only, so values may contain =; a line with an empty
                    // key or value yields fewer than two parts and is ignored, as are unknown
                    // keys.
                    var parts = line.Split(new[] { '=' }, 2, StringSplitOptions.RemoveEmptyEntries);
                    if (parts.Length == 2)
                    {
                        switch (parts[0].ToLowerInvariant())
                        {
                            case "stats_keywordtext":
                                Global.Content_KeywordText = parts[1];
                                break;
                            case "stats_keywordurl":
                                Global.Content_KeywordUrl = parts[1];
                                break;
                            case "stats_producturl":
                                Global.Content_ProductUrl = parts[1];
                                break;
                            case "companylinktext":
                                Global.Content_CompanyText = parts[1];
                                break;
                            case "companylinkurl":
                                Global.Content_CompanyUrl = parts[1];
                                break;
                            case "stats6_basehelpurl":
                                Global.Content_BaseHelpUrl = parts[1];
                                break;
                        }
                    }
                }
            }
            catch { }
            
            // The timestamp is stamped and saved even when the call failed, so a failed attempt is
            // not retried for another week.
            Global.Content_LastUpdate = DateTime.UtcNow;
            Global.ContentSave();
        }
	}
}
