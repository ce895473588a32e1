/*
 * Runs a background thread that does three jobs in order, first 30 seconds after Start and then
 * about once a day until stopped. It fetches reminders through the daily callback, checks whether
 * the license activation was revoked or flagged for conflict, and refreshes update notices and
 * product content. Each job posts admin reminders through EventInterfaceHelper, and two of them
 * record in configuration what they have already handled: used reminder IDs, the last builds
 * announced and the content timestamp. Stop only clears the running flag, and the loop sees it
 * within about a second.
 */
using System;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Threading;
using System.Xml;
using System.Xml.Linq;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.Events;
using RalveLia.Config.Utility.Logging;
using EvbeDex.Common.Licensing;
using EvbeDex.Common.Licensing.Models;
using EvbeDex.Web.WebServices;
using SSWeb.HelperClasses.Files;
using SSWeb.HelperClasses.Licensing;
using EvbeDex.Web.Controls;


namespace SSWeb.HelperClasses.BackgroundTasks
{
    public class SendDailyDataThread
    {
        // Private vars
        bool _isRunning = false;
        Thread _runThread;
        /// <summary>
        /// When the outer loop next runs the jobs; the inner wait loop compares the clock against
        /// it every second.
        /// </summary>
        DateTime _nextCheckTime = DateTime.MinValue;


        public void Start()
        {
            // A background thread does not keep the process alive when the application shuts down.
            _runThread = new Thread(Run);
            _runThread.IsBackground = true;
            _runThread.Name = "SendDailyData";
            _runThread.Start();
        }


        public void Stop()
        {
            // Stop does not wait for the thread to end; the loop exits once it next reads the
            // cleared flag.
            _isRunning = false;
            _runThread = null;
        }



        private void Run()
        {
            try
            {
                _isRunning = true;
                _nextCheckTime = DateTime.Now;

                Thread.Sleep(30.Seconds()); // want to wait for all service checks to finish first


                while (_isRunning)
                {
                    // Exceptions escaping the jobs are discarded so the loop keeps going, but they
                    // run in sequence, so one throwing skips the later ones for that day.
                    try
                    {
                        // Daily Callback
                        GetNewReminders();

                        // Licensing Check
                        PerformLicensingCheck();

                        // Update dynamic content in ConfigFileLoader
                        UpdateDynamicContent();
                    }
                    catch { }

                    // The next run is 24 hours after the jobs finish, so the schedule shifts by
                    // each run's duration. Sleeping in one-second steps lets Stop take effect
                    // quickly.
                    _nextCheckTime = DateTime.Now.AddDays(1);

                    while (_isRunning && _nextCheckTime > DateTime.Now)
                    {
                        Thread.Sleep(1.Seconds());
                    }
                }
            }
            catch (Exception ex)
            {
                // Only exceptions outside the per-iteration try, such as from the initial sleep,
                // reach here, and they end the thread.
                Log.SSWeb.AddException(ex, EvbeDex.Common.Logging.LogLevels.FatalError);
            }
        }


        /// <summary>
        /// Sends the license key, machine name, server and site counts, activation key and
        /// three-part version. A null or unsuccessful result means there is nothing to post.
        /// </summary>
        static void GetNewReminders()
        {
            try
            {
                var lic = LicensingHelper.ProductLicense;
                var ret = CallbackApiClient.PerformCallback(new DailyCallbackInputs { LicenseKey = lic.LicenseKey, MachineName = lic.MachineName, Servers = ConfigServer.GetAll().Length, Domains = ConfigSite.GetAll().Length, ActivationString = LicensingHelper.CurrentActivationKey, Version = Assembly.GetExecutingAssembly().GetName().Version.ToString(3), MasterProduct = "ralvelia" });
                if (ret == null || !ret.Result)
                    return; // No reminders


                // Settings are assigned back only when at least one reminder was new.
                bool updateConfig = false;
                var configSettings = AppConfigFile.Settings;
                foreach (DailyCallbackReminder reminder in ret.Reminders)
                {
                    // Each reminder is posted once to the user named Administrator with site ID 0,
                    // then its ID is added to the used list so later callbacks skip it.
                    if (!RalveLia.Config.AppConfigFile.Settings.UsedReminderIdList.Contains(reminder.ReminderId))
                    {
                        var user = ConfigUser.GetOne(0, "Administrator");

                        var r = new EventReminderEntity { BodyText = reminder.Body, Subject = reminder.Subject };
                        EventInterfaceHelper.AddManualSystemReminder(user, r);

                        updateConfig = true;
                        configSettings.UsedReminderIdList.Add(reminder.ReminderId);
                    }
                }

                if (updateConfig)
                {
                    AppConfigFile.Settings = configSettings;
                }
            }
            catch { }
        }


        /// <summary>
        /// Skipped for free licenses. A revoked key posts a conflict reminder and clears all five
        /// license and activation fields before refreshing the friendly name. A key only warned of
        /// conflict gets the same reminder but keeps its license, and since nothing is recorded, it
        /// gets the reminder on every daily run while the warning lasts.
        /// </summary>
        void PerformLicensingCheck()
        {
            try
            {
                if (LicensingHelper.IsFree)
                    return; // Free users don't go through activation

                // Only check the activation if this is an activated instance
                var user = ConfigUser.GetOne(0, "Administrator");
                if (ActivationApiClient.IsLicenseRevoked(LicensingHelper.CurrentLicenseKey))
                {
                    EventInterfaceHelper.AddManualSystemReminder(user, new EventReminderEntity { Subject = GlobalStrings.LicenseConflictSubject, BodyText = GlobalStrings.LicenseConflictMessage + "\r\n\r\n" + GlobalStrings.ContactEvbeDex });

                    // Revoked activations get returned to Free
                    LicensingHelper.CurrentLicenseKey = "";
                    LicensingHelper.CurrentActivationKey = "";
                    LicensingHelper.CurrentActivationSignature = "";
                    LicensingHelper.CurrentActivationKeyMethod = "";
                    LicensingHelper.CurrentActivationSignatureMethod = "";
                    // Reset branding memory if Enterprise forced free
                    CustomPage.RefreshApplicationFriendlyName();
                }
                else if (ActivationApiClient.IsLicenseWarnedOfConflict(LicensingHelper.CurrentLicenseKey))
                {
                    EventInterfaceHelper.AddManualSystemReminder(user, new EventReminderEntity { Subject = GlobalStrings.LicenseConflictSubject, BodyText = GlobalStrings.LicenseConflictMessage + "\r\n\r\n" + GlobalStrings.ContactEvbeDex });
                }
            }
            catch (Exception ex)
            {
                Log.SSWeb.AddException(ex, EvbeDex.Common.Logging.LogLevels.FatalError);
            }
        }


        /// <summary>
        /// Runs at most once per 7 days by ContentLastUpdate in UTC; e.g. a last update on day 1
        /// makes calls return early until day 8. The version check and the product-variable fetch
        /// each have their own try, so one failing does not stop the other.
        /// </summary>
        static void UpdateDynamicContent()
        {
            if (ConfigFileLoader.ContentLastUpdate.AddDays(7) > DateTime.UtcNow)
                return; // We don't need to check everything right now

            try 
            {
                var myVersion = ProductNameAndVersion.ProductVersion;
                // The feed URL comes from the SSWeb.UpdatesUrl app setting, with a local fallback,
                // and the user agent carries the running three-part version.
                HttpWebRequest requestNewVersion = (HttpWebRequest)WebRequest.Create(System.Configuration.ConfigurationManager.AppSettings["SSWeb.UpdatesUrl"] ?? "http://127.0.0.1:9999/updates/SSVersions.xml");
                requestNewVersion.UserAgent = "RalveLia " + myVersion.ToString(3);
                using (HttpWebResponse responseNewVersion = (HttpWebResponse)requestNewVersion.GetResponse())
                using (System.IO.Stream encoded = responseNewVersion.GetResponseStream())
                {
                    System.Xml.Linq.XDocument versions;
                    // DTD processing is ignored and no resolver is set, so DTDs and external
                    // entities in the feed are not resolved.
                    using (var reader = XmlReader.Create(encoded, new XmlReaderSettings { DtdProcessing = DtdProcessing.Ignore, XmlResolver = null }))
                        versions = XDocument.Load(reader);

                    var items = versions.Descendants("item");
                    // The first item whose title starts with the running major and a dot counts as
                    // the newest build in this line. Feed order decides, e.g. running 4.2.0 with
                    // titles 5.0.1, 4.3.2, 4.2.9 picks 4.3.2.
                    var mostRecent = items.FirstOrDefault(p => p.Element("title") != null && p.Element("title").Value.StartsWith(myVersion.Major + "."));
                    if (mostRecent != null)
                    {
                        var mostRecentVersion = new Version(mostRecent.Element("title").Value);
                        // A reminder is posted only for a build newer than the running one and
                        // different from the last recorded, so each build is announced once. The
                        // recorded value is updated even when nothing is posted.
                        if (mostRecentVersion != ConfigFileLoader.MostRecentBuildAvailable && mostRecentVersion > ProductNameAndVersion.ProductVersion)
                        {
                            // Post an admin message about it
                            var user = ConfigUser.GetOne(0, "Administrator");
                            var r = new EventReminderEntity { BodyText = string.Format(GlobalStrings.UpdateAvailableReminder_Body, mostRecentVersion.ToString(3), mostRecent.Element("link").Value), Subject = string.Format(GlobalStrings.UpdateAvailableReminder_Subject, mostRecentVersion.ToString(3)) };
                            EventInterfaceHelper.AddManualSystemReminder(user, r);
                        }

                        ConfigFileLoader.MostRecentBuildAvailable = mostRecentVersion;
                    }

                    // Next, every item is scanned for the highest version overall, starting from
                    // the running version so only newer ones replace it.
                    var mostRecentMajorVersion = myVersion;
                    XElement mostRecentMajor = null;
                    foreach (var v in items)
                    {
                        var version = new Version(v.Element("title").Value);
                        if (version > mostRecentMajorVersion)
                        {
                            mostRecentMajorVersion = version;
                            mostRecentMajor = v;
                        }
                    }

                    // A major-upgrade reminder needs the highest version to be in a higher major
                    // than both the running one and the major last announced. E.g. running 4.2,
                    // feed top 5.0.1 and last major 4 posts and records 5.0.1, so a later 5.1 is
                    // not announced again.
                    if (mostRecentMajor != null && mostRecentMajorVersion > myVersion && mostRecentMajorVersion.Major > myVersion.Major && ConfigFileLoader.MostRecentMajorBuildAvailable.Major < mostRecentMajorVersion.Major)
                    {
                        // Post an admin message about it
                        var user = ConfigUser.GetOne(0, "Administrator");
                        var r = new EventReminderEntity { BodyText = string.Format(GlobalStrings.UpdateAvailableReminder_Body, mostRecentMajorVersion.ToString(3), mostRecentMajor.Element("link").Value), Subject = string.Format(GlobalStrings.UpdateAvailableReminder_Subject, mostRecentMajorVersion.ToString(3)) };
                        EventInterfaceHelper.AddManualSystemReminder(user, r);

                        ConfigFileLoader.MostRecentMajorBuildAvailable = mostRecentMajorVersion;
                    }
                }
            }
            catch (Exception ex)
            {
                Log.SSWeb.AddException(ex, EvbeDex.Common.Logging.LogLevels.FatalError);
            }



            // Now capture content from product.asmx service
            int rand = new Random().Next(0, 50);
            // A random number from 0 to 49 fills the {0} placeholder of the URL template, which
            // comes from the SSWeb.ProductInfoUrl setting when present.
            string apiUrl = string.Format(System.Configuration.ConfigurationManager.AppSettings["SSWeb.ProductInfoUrl"] ?? "http://127.0.0.1:9999/a{0}/ProductInfo.asmx", rand);
            try
            {
                // Create database of variables to use to contact ProductInfo at the end of the call
                var varDataToSend = new System.Collections.Generic.List<string> 
                {
                      "MasterProductName=RalveLia",
                      "Version=" + ProductNameAndVersion.ProductVersion.ToString(3)
                };
                // Name of the per-major help URL variable, e.g. stats4_basehelpurl when the
                // running major is 4.
                string baseHelpUrlDbName = "stats" + ProductNameAndVersion.ProductVersion.ToString(1) + "_basehelpurl";

                // Enterprise is checked first, so an enterprise non-free install reports Ent, a
                // free one Free, and any other Pro.
                if (CustomPage.IsEnterpriseButNotFree)
                    varDataToSend.Add("Edition=Ent");
                else if (LicensingHelper.IsFree)
                    varDataToSend.Add("Edition=Free");
                else
                    varDataToSend.Add("Edition=Pro");

                // Make the call to the web service
                var prodInfo = new ProductInfo();
                prodInfo.Url = apiUrl;
                var resp = prodInfo.GetProductVariables(varDataToSend.ToArray());

                // Parse the returned data
                foreach (string item in resp)
                {
                    // Each entry is split at its first '=' only, so values may contain '='.
                    // Entries lacking a non-empty name or value are skipped, e.g.
                    // "companylinkurl=a=b" sets the company URL to "a=b", while "companylinkurl="
                    // is ignored.
                    string[] splititem = item.Split(new[] { '=' }, 2, StringSplitOptions.RemoveEmptyEntries);
                    if (splititem.Length == 2)
                    {
                        // Fixed keys match case-insensitively. Any other name is compared with the
                        // help URL variable and ignored if it does not match.
                        switch (splititem[0].ToLowerInvariant())
                        {
                            case "stats_keywordtext":
                                ConfigFileLoader.ContentKeywordText = splititem[1];
                                break;
                            case "stats_keywordurl":
                                ConfigFileLoader.ContentKeywordUrl = splititem[1];
                                break;
                            case "stats_producturl":
                                ConfigFileLoader.ContentProductUrl = splititem[1];
                                break;
                            case "companylinktext":
                                ConfigFileLoader.ContentCompanyText = splititem[1];
                                break;
                            case "companylinkurl":
                                ConfigFileLoader.ContentCompanyUrl = splititem[1];
                                break;
                            default:
                                if (splititem[0].EqualsInvariant(baseHelpUrlDbName))
                                    ConfigFileLoader.ContentBaseHelpUrl = splititem[1];
                                break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Log.SSWeb.AddException(ex, EvbeDex.Common.Logging.LogLevels.FatalError);
            }
            

            // The timestamp is stored and saved whatever happened above, so the 7-day wait
            // restarts even after a failed refresh.
            ConfigFileLoader.ContentLastUpdate = DateTime.UtcNow;
            ConfigFileLoader.ContentSave();
        }
    }
}
