/*
 * Exposes a remotable object through which a client manages the service's site list. Every public
 * method except the constructor first runs VerifyAuthString, directly or through the overload it
 * delegates to. That check compares the caller's string with the stored service key, and while the
 * key is empty it adopts a non-empty caller string as the key and saves it. FullSiteUpdate and
 * SiteUpdate parse two pipe-delimited texts that start with "OK": the first gives shared extension
 * lists and retention limits, the second one record per site. They build SiteSettings objects that
 * inherit those shared values, hand the array to ServiceWorker (SetAllSites or UpdateAllSites) and
 * raise the FTP refresh flag. The status queries read ServiceWorker.AllSiteSettings under its
 * locker, and key saves go through SaveServerSettings, which pauses the settings file watcher
 * while writing.
 */
using System;
using System.Collections;
using RalveLia.Config.Remoting.Interfaces; using RalveLia.Config.Remoting.POCO;
using SStatSvc.Config;
using SStatSvc.Control;
using System.Data.SqlClient;
namespace SStatSvc.Communication
{
    /// <summary>
    /// Management of the site list.  Uses .Net Remoting to process server-client interaction
    /// through the RalveLia.Interface
    /// </summary>
    public class SiteList : MarshalByRefObject, ISiteList
    {
        /// <summary>
        /// Creates a new instance of the SiteList class
        /// </summary>
        public SiteList()  //constructor		
        {

        }

        /// <summary>
        /// Determines whether or not the interaction is authorized
        /// </summary>
        /// <param name="AuthString">authentication string (preconfigured in the master service, or rolling)</param>
        private void VerifyAuthString(string AuthString)
        {
            ServerSettings.AssertLoaded();
            // An empty stored key means no client is bound yet, so the first caller with a
            // non-empty string becomes the key and is saved at once; the comparison below then
            // passes for that same string. When the key is already set, the && stops before
            // AuthString.Length is read.
            if (ServerSettings.Settings.ServiceKey == "" && AuthString.Length > 0)
            {
                ServerSettings.Settings.ServiceKey = AuthString;
                SaveServerSettings();
            }
            // Any mismatch throws before the caller's work starts, so nothing after
            // VerifyAuthString runs for a wrong string once a key is bound.
            if (ServerSettings.Settings.ServiceKey != AuthString)
                throw new Exception("Not Authorized");
        }

        private static string DePipe(string val)
        {
            return val.Replace("@@COMMA@@", ",").Replace("@@PIPE@@", "|");
        }

        /// <summary>
        /// Resets the connection key.
        /// </summary>
        /// <param name="AuthString">The authentication string.</param>
        public void Reset(string AuthString)
        {
            // The current key must be proven before it can be cleared, and after the save the next
            // call with any non-empty string binds a new key in VerifyAuthString.
            VerifyAuthString(AuthString);
            ServerSettings.Settings.ServiceKey = "";
            SaveServerSettings();
        }

        /// <summary>
        /// Saves the server settings with their file's watcher off, so that the save restarts nothing;
        /// between a restart's stop and start there is no watcher.
        /// </summary>
        private static void SaveServerSettings()
        {
            System.IO.FileSystemWatcher watcher = ServiceWorker.ServerSettingsFSW;
            // Events are switched off around the write so the service's own save is not seen as an
            // outside change; the null check covers the time between a restart's stop and start
            // when no watcher exists.
            if (watcher != null) watcher.EnableRaisingEvents = false;
            ServerSettings.Settings.Save();
            if (watcher != null) watcher.EnableRaisingEvents = true;
        }

        /// <summary>
        /// Adds or updates the site list.  Verifies authentication string then deserializes
        /// the Data Transfer Object to build a SiteSettings object.  Adds the SiteSettings
        /// object to a collection.  Calls to change the site list in the service worker
        /// </summary>
        /// <param name="AuthString">authentication string</param>
        /// <param name="SiteDefaults">serialized data transfer object containing global site settings (encapsulated in SiteSettings class)</param>
        /// <param name="SiteDetails">serialized data transfer object containing cleint specific site settings (encapsulated in SiteSettings class)</param>
        public void FullSiteUpdate(string AuthString, string SiteDefaults, string SiteDetails)
        {
            // The parsing below appears again, line for line, in SiteUpdate; only the final
            // hand-off differs, so a change to the format must be made in both methods.
            string result = "";
            string[] parms;
            // 500 is only the starting capacity; the list grows past 500 sites as needed.
            ArrayList al = new ArrayList(500);
            SiteSettings newSetting = null;
            // Holds the values every site inherits; any field whose slot is missing from the
            // defaults text keeps what new SiteSettings() gave it.
            SiteSettings DefaultSet = new SiteSettings();

            //Test for authorization
            VerifyAuthString(AuthString);

            //Process default data
            result = SiteDefaults;
            // If SiteDefaults does not start with "OK", neither text is parsed and an empty array
            // still reaches SetAllSites, so the service is given zero sites.
            if (result.StartsWith("OK"))
            {
                //Trim off OK
                result = result.Substring(3).TrimStart();

                // Substring(3) drops "OK" and the character after it, and TrimStart removes
                // further spaces, e.g. "OK x|y|z|htm,aspx|..." becomes "x|y|z|htm,aspx|..."; a
                // text of exactly "OK" throws there. Slots 0 to 2 are not read; slots 3 to 8 are
                // the page, dynamic download, download, document, hack attempt and image lists,
                // then slot 9 is log days and slot 10 is log months.
                parms = result.Split('|');
                // Each slot is read only when the split yields enough parts, e.g. 8 parts fill the
                // lists up to ExtensionHackAttempt and leave images and both limits at their
                // initial values.
                if (parms.Length >= 4)
                    DefaultSet.ExtensionPages = parms[3].Split(',');
                if (parms.Length >= 5)
                    DefaultSet.ExtensionDynamicDownloads =
                        parms[4].Split(',');
                if (parms.Length >= 6)
                    DefaultSet.ExtensionDownloads =
                        parms[5].Split(',');
                if (parms.Length >= 7)
                    DefaultSet.ExtensionDocuments =
                        parms[6].Split(',');
                if (parms.Length >= 8)
                    DefaultSet.ExtensionHackAttempt =
                        parms[7].Split(',');
                if (parms.Length >= 9)
                    DefaultSet.ExtensionImages =
                        parms[8].Split(',');
                // int.Parse throws on a non-numeric slot, which ends the call before ServiceWorker
                // or the refresh flag is touched.
                if (parms.Length >= 10)
                    DefaultSet.LogMaxDays = int.Parse(parms[9]);
                if (parms.Length >= 11)
                    DefaultSet.SmarterLogMaxMonths = int.Parse(parms[10]);

                // Each list entry is unescaped and given a leading dot if it lacks one, e.g. "htm"
                // becomes ".htm" and ".aspx" stays as is; an empty entry from a trailing comma
                // becomes ".". The loops run over whatever array each field holds, including the
                // initial one when its slot was absent.
                for (int pg = 0; pg < DefaultSet.ExtensionPages.Length; pg++)
                {
                    DefaultSet.ExtensionPages[pg] =
                        DePipe(DefaultSet.ExtensionPages[pg]);
                    if (!DefaultSet.ExtensionPages[pg].StartsWith("."))
                        DefaultSet.ExtensionPages[pg] =
                            "." + DefaultSet.ExtensionPages[pg];
                }
                for (int dd = 0;
                    dd < DefaultSet.ExtensionDynamicDownloads.Length;
                    dd++)
                {
                    DefaultSet.ExtensionDynamicDownloads[dd] =
                        DePipe(DefaultSet.ExtensionDynamicDownloads[dd]);
                    if (!DefaultSet.ExtensionDynamicDownloads[dd].StartsWith("."))
                        DefaultSet.ExtensionDynamicDownloads[dd] =
                            "." + DefaultSet.ExtensionDynamicDownloads[dd];
                }
                for (int nd = 0; nd < DefaultSet.ExtensionDownloads.Length; nd++)
                {
                    DefaultSet.ExtensionDownloads[nd] =
                        DePipe(DefaultSet.ExtensionDownloads[nd]);
                    if (!DefaultSet.ExtensionDownloads[nd].StartsWith("."))
                        DefaultSet.ExtensionDownloads[nd] =
                            "." + DefaultSet.ExtensionDownloads[nd];
                }
                for (int doc = 0; doc < DefaultSet.ExtensionDocuments.Length; doc++)
                {
                    DefaultSet.ExtensionDocuments[doc] =
                        DePipe(DefaultSet.ExtensionDocuments[doc]);
                    if (!DefaultSet.ExtensionDocuments[doc].StartsWith("."))
                        DefaultSet.ExtensionDocuments[doc] =
                            "." + DefaultSet.ExtensionDocuments[doc];
                }
                for (int hack = 0; hack < DefaultSet.ExtensionHackAttempt.Length;
                    hack++)
                {
                    DefaultSet.ExtensionHackAttempt[hack] =
                        DePipe(DefaultSet.ExtensionHackAttempt[hack]);
                    if (!DefaultSet.ExtensionHackAttempt[hack].StartsWith("."))
                        DefaultSet.ExtensionHackAttempt[hack] =
                            "." + DefaultSet.ExtensionHackAttempt[hack];
                }
                for (int img = 0; img < DefaultSet.ExtensionImages.Length; img++)
                {
                    DefaultSet.ExtensionImages[img] =
                        DePipe(DefaultSet.ExtensionImages[img]);
                    if (!DefaultSet.ExtensionImages[img].StartsWith("."))
                        DefaultSet.ExtensionImages[img] =
                            "." + DefaultSet.ExtensionImages[img];
                }

                //Process site data
                result = SiteDetails;
                // A SiteDetails text without "OK" leaves the list empty even though the defaults
                // were parsed.
                if (result.StartsWith("OK"))
                {
                    //Trim off OK
                    result = result.Substring(3).TrimStart();

                    // Each '|' part is one site record, parsed whole by ParseExt; parts that are
                    // empty or only whitespace are skipped.
                    parms = result.Split('|');
                    foreach (string parm in parms)
                    {
                        if (parm.Trim().Length > 0)
                        {
                            newSetting = new SiteSettings();
                            newSetting.ParseExt(parm);
                            // The trimmed, lower-cased action text picks the status, e.g. " Paused
                            // " gives Paused; any other text, including an empty one, gives
                            // InQueue.
                            switch (newSetting.CurrentAction.Trim().ToLower())
                            {
                                case "moving":
                                    newSetting.Status = StatusType.Moving;
                                    break;
                                case "reimporting":
                                    newSetting.Status = StatusType.ReImporting;
                                    break;
                                case "reprocessing":
                                    newSetting.Status = StatusType.ReProcessing;
                                    break;
                                case "reprocessing2":
                                    newSetting.Status =
                                        StatusType.ReProcessingStep2;
                                    break;
                                case "paused":
                                    newSetting.Status = StatusType.Paused;
                                    break;
                                case "disabled":
                                    newSetting.Status = StatusType.Disabled;
                                    break;
                                default:
                                    newSetting.Status = StatusType.InQueue;
                                    break;
                            }

                            // Every site takes the extension lists from the defaults, replacing
                            // any list ParseExt may have set.
                            newSetting.ExtensionPages = DefaultSet.ExtensionPages;
                            newSetting.ExtensionDynamicDownloads =
                                DefaultSet.ExtensionDynamicDownloads;
                            newSetting.ExtensionDownloads = DefaultSet.ExtensionDownloads;
                            newSetting.ExtensionDocuments = DefaultSet.ExtensionDocuments;
                            newSetting.ExtensionHackAttempt = DefaultSet.ExtensionHackAttempt;
                            newSetting.ExtensionImages = DefaultSet.ExtensionImages;
                            // A limit of -1 after ParseExt means the site has none of its own and
                            // inherits the default, e.g. -1 with a default of 90 becomes 90; any
                            // other value, including 0, is kept.
                            if (newSetting.LogMaxDays == -1)
                                newSetting.LogMaxDays = DefaultSet.LogMaxDays;
                            if (newSetting.SmarterLogMaxMonths == -1)
                                newSetting.SmarterLogMaxMonths =
                                    DefaultSet.SmarterLogMaxMonths;

                            al.Add(newSetting);
                        }
                    }
                }
            }
            //Process all of it                
            ServiceWorker.SetAllSites((SiteSettings[])al.ToArray(typeof(SiteSettings)));

            //Immediately refresh the FTP sites list
            FtpDownloadThread.ImmediateRefreshFlag = true;
        }

        /// <summary>
        /// Updates the site list
        /// </summary>
        /// <param name="AuthString">authentication string</param>
        /// <param name="SiteDefaults">serialized data transfer object containing global site settings (encapsulated in SiteSettings class)</param>
        /// <param name="SiteDetails">serialized data transfer object containing cleint specific site settings (encapsulated in SiteSettings class)</param>
        public void SiteUpdate(string AuthString, string SiteDefaults, string SiteDetails)
        {
            // Parses exactly as FullSiteUpdate does; only the final call differs, passing the
            // array to ServiceWorker.UpdateAllSites instead of SetAllSites.
            string result = "";
            string[] parms;
            ArrayList al = new ArrayList(500);
            SiteSettings newSetting = null;
            SiteSettings DefaultSet = new SiteSettings();

            //Test for authorization
            VerifyAuthString(AuthString);

            //Process default data
            result = SiteDefaults;
            // As above, a defaults text without "OK" sends an empty array, here to UpdateAllSites.
            if (result.StartsWith("OK"))
            {
                //Trim off OK
                result = result.Substring(3).TrimStart();

                parms = result.Split('|');
                if (parms.Length >= 4)
                    DefaultSet.ExtensionPages = parms[3].Split(',');
                if (parms.Length >= 5)
                    DefaultSet.ExtensionDynamicDownloads =
                        parms[4].Split(',');
                if (parms.Length >= 6)
                    DefaultSet.ExtensionDownloads =
                        parms[5].Split(',');
                if (parms.Length >= 7)
                    DefaultSet.ExtensionDocuments =
                        parms[6].Split(',');
                if (parms.Length >= 8)
                    DefaultSet.ExtensionHackAttempt =
                        parms[7].Split(',');
                if (parms.Length >= 9)
                    DefaultSet.ExtensionImages =
                        parms[8].Split(',');
                // A non-numeric limit throws here, before UpdateAllSites or the refresh flag is
                // reached.
                if (parms.Length >= 10)
                    DefaultSet.LogMaxDays = int.Parse(parms[9]);
                if (parms.Length >= 11)
                    DefaultSet.SmarterLogMaxMonths = int.Parse(parms[10]);

                for (int pg = 0; pg < DefaultSet.ExtensionPages.Length; pg++)
                {
                    DefaultSet.ExtensionPages[pg] =
                        DePipe(DefaultSet.ExtensionPages[pg]);
                    if (!DefaultSet.ExtensionPages[pg].StartsWith("."))
                        DefaultSet.ExtensionPages[pg] =
                            "." + DefaultSet.ExtensionPages[pg];
                }
                for (int dd = 0;
                    dd < DefaultSet.ExtensionDynamicDownloads.Length;
                    dd++)
                {
                    DefaultSet.ExtensionDynamicDownloads[dd] =
                        DePipe(DefaultSet.ExtensionDynamicDownloads[dd]);
                    if (!DefaultSet.ExtensionDynamicDownloads[dd].StartsWith("."))
                        DefaultSet.ExtensionDynamicDownloads[dd] =
                            "." + DefaultSet.ExtensionDynamicDownloads[dd];
                }
                for (int nd = 0; nd < DefaultSet.ExtensionDownloads.Length; nd++)
                {
                    DefaultSet.ExtensionDownloads[nd] =
                        DePipe(DefaultSet.ExtensionDownloads[nd]);
                    if (!DefaultSet.ExtensionDownloads[nd].StartsWith("."))
                        DefaultSet.ExtensionDownloads[nd] =
                            "." + DefaultSet.ExtensionDownloads[nd];
                }
                for (int doc = 0; doc < DefaultSet.ExtensionDocuments.Length; doc++)
                {
                    DefaultSet.ExtensionDocuments[doc] =
                        DePipe(DefaultSet.ExtensionDocuments[doc]);
                    if (!DefaultSet.ExtensionDocuments[doc].StartsWith("."))
                        DefaultSet.ExtensionDocuments[doc] =
                            "." + DefaultSet.ExtensionDocuments[doc];
                }
                for (int hack = 0; hack < DefaultSet.ExtensionHackAttempt.Length;
                    hack++)
                {
                    DefaultSet.ExtensionHackAttempt[hack] =
                        DePipe(DefaultSet.ExtensionHackAttempt[hack]);
                    if (!DefaultSet.ExtensionHackAttempt[hack].StartsWith("."))
                        DefaultSet.ExtensionHackAttempt[hack] =
                            "." + DefaultSet.ExtensionHackAttempt[hack];
                }
                for (int img = 0; img < DefaultSet.ExtensionImages.Length; img++)
                {
                    DefaultSet.ExtensionImages[img] =
                        DePipe(DefaultSet.ExtensionImages[img]);
                    if (!DefaultSet.ExtensionImages[img].StartsWith("."))
                        DefaultSet.ExtensionImages[img] =
                            "." + DefaultSet.ExtensionImages[img];
                }

                //Process site data
                result = SiteDetails;
                if (result.StartsWith("OK"))
                {
                    //Trim off OK
                    result = result.Substring(3).TrimStart();

                    parms = result.Split('|');
                    foreach (string parm in parms)
                    {
                        if (parm.Trim().Length > 0)
                        {
                            newSetting = new SiteSettings();
                            newSetting.ParseExt(parm);
                            switch (newSetting.CurrentAction.Trim().ToLower())
                            {
                                case "moving":
                                    newSetting.Status = StatusType.Moving;
                                    break;
                                case "reimporting":
                                    newSetting.Status = StatusType.ReImporting;
                                    break;
                                case "reprocessing":
                                    newSetting.Status = StatusType.ReProcessing;
                                    break;
                                case "reprocessing2":
                                    newSetting.Status =
                                        StatusType.ReProcessingStep2;
                                    break;
                                case "paused":
                                    newSetting.Status = StatusType.Paused;
                                    break;
                                case "disabled":
                                    newSetting.Status = StatusType.Disabled;
                                    break;
                                default:
                                    newSetting.Status = StatusType.InQueue;
                                    break;
                            }

                            newSetting.ExtensionPages = DefaultSet.ExtensionPages;
                            newSetting.ExtensionDynamicDownloads =
                                DefaultSet.ExtensionDynamicDownloads;
                            newSetting.ExtensionDownloads = DefaultSet.ExtensionDownloads;
                            newSetting.ExtensionDocuments = DefaultSet.ExtensionDocuments;
                            newSetting.ExtensionHackAttempt = DefaultSet.ExtensionHackAttempt;
                            newSetting.ExtensionImages = DefaultSet.ExtensionImages;
                            // Same -1 inheritance as in FullSiteUpdate: only a site without its
                            // own limit takes the default value.
                            if (newSetting.LogMaxDays == -1)
                                newSetting.LogMaxDays = DefaultSet.LogMaxDays;
                            if (newSetting.SmarterLogMaxMonths == -1)
                                newSetting.SmarterLogMaxMonths =
                                    DefaultSet.SmarterLogMaxMonths;
                            al.Add(newSetting);
                        }
                    }
                }
            }
            //Process all of it                
            ServiceWorker.UpdateAllSites((SiteSettings[])al.ToArray(typeof(SiteSettings)));

            //Immediately refresh the FTP sites list
            FtpDownloadThread.ImmediateRefreshFlag = true;
        }

        /// <summary>
        /// Takes the site list, then keeps each site's SEO and site tuning settings (given in the
        /// order of the sites) for the SettingsController.
        /// </summary>
        public void FullSiteUpdate(string AuthString, string SiteDefaults, string SiteDetails, RalveLia.Config.ConfigSeoSettings[] SeoSettings, RalveLia.Config.ConfigFiles.ConfigSiteTuning[] TuningSettings)
        {
            // The site list is applied first, so if that call throws (bad key or unparsable text)
            // the SEO and tuning arrays are never stored.
            FullSiteUpdate(AuthString, SiteDefaults, SiteDetails);
            SettingsController.StoreSiteSettings(SeoSettings, TuningSettings);
        }

        /// <summary>
        /// Single-site variant: runs SiteUpdate, then wraps the one SEO object and the one tuning
        /// object in one-element arrays for StoreSiteSettings.
        /// </summary>
        public void SiteUpdate(string AuthString, string SiteDefaults, string SiteDetails, RalveLia.Config.ConfigSeoSettings SeoSettings, RalveLia.Config.ConfigFiles.ConfigSiteTuning TuningSettings)
        {
            SiteUpdate(AuthString, SiteDefaults, SiteDetails);
            SettingsController.StoreSiteSettings(new RalveLia.Config.ConfigSeoSettings[] { SeoSettings }, new RalveLia.Config.ConfigFiles.ConfigSiteTuning[] { TuningSettings });
        }

        /// <summary>
        /// Stops a site's reprocessing (or reimport) and sets it back in the queue.
        /// </summary>
        public void AbortSiteReprocess(string AuthString, int SiteID)
        {
            // Processing of the site is stopped before its action text is set to empty, which is
            // the text the parsing switch above maps to InQueue.
            VerifyAuthString(AuthString);
            ServiceWorker.tasks.StopProcessingSite(SiteID);
            ServiceWorker.SetSiteStatus(SiteID, "");
        }

        /// <summary>
        /// Queries the status for a specific site
        /// </summary>
        /// <param name="AuthString">authentication string</param>
        /// <param name="SiteID">index of the site ID</param>
        public QueryStatusReturn QueryStatusForSite(string AuthString, int SiteID)
        {
            // If no site matches, this default instance is returned rather than null; if several
            // sites share the ID, the loop keeps the last match because it does not break.
            QueryStatusReturn qsr = new QueryStatusReturn();
            //Test for authorization
            VerifyAuthString(AuthString);

            //Test for appropriate site
            lock (ServiceWorker.AllSiteSettingsLocker)
            {
                // The loop runs inside a lock on AllSiteSettingsLocker, so any code taking the
                // same lock cannot change the list while it is read.
                foreach (SiteSettings ss in ServiceWorker.AllSiteSettings)
                {
                    if (ss.SiteID == SiteID)
                    {
                        qsr = new QueryStatusReturn();
                        qsr.SiteID = ss.SiteID;
                        qsr.Status = ss.CurrentAction;
                        qsr.MoveStatus = ss.MoveStatus;
                    }
                }
            }
            return qsr;
        }

        /// <summary>
        /// Queries the status.
        /// </summary>
        /// <param name="AuthString">authentication string</param>
        public QueryStatusReturn[] QueryStatusForAllSites(string AuthString)
        {
            ArrayList al = new ArrayList();
            //Test for authorization
            VerifyAuthString(AuthString);
            QueryStatusReturn qsr;
            //Test for appropriate site
            lock (ServiceWorker.AllSiteSettingsLocker)
            {
                // One entry per site in list order, read under the same lock; an empty list gives
                // a zero-length array.
                foreach (SiteSettings ss in ServiceWorker.AllSiteSettings)
                {
                    qsr = new QueryStatusReturn();
                    qsr.SiteID = ss.SiteID;
                    qsr.Status = ss.CurrentAction;
                    qsr.MoveStatus = ss.MoveStatus;
                    al.Add(qsr);
                }
            }
            return (QueryStatusReturn[])al.ToArray(typeof(QueryStatusReturn));
        }
    }
}
