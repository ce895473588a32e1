using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels;
using System.Text;
using System.Threading;
using System.Web;
using Newtonsoft.Json;
using RalveLia.Config;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.Remoting.Interfaces;
using RalveLia.Config.Remoting.POCO;
using RalveLia.Config.SEO;
using RalveLia.Config.SiteTuning;
using RalveLia.Config.Utility;
using RalveLia.Config.Utility.Logging;
using EvbeDex.Common.ExtensionMethods;
using EvbeDex.Common.IO.Logging;
using EvbeDex.Common.Logging;
using SSWeb.HelperClasses.Utility; using Log = RalveLia.Config.Utility.Logging.Log;

namespace SSWeb.HelperClasses {
    /// <summary>
    /// Communicates information with RalveLia processing servers
    /// </summary>
    public static partial class ServiceCommunication {
        /// <summary>
        /// Generic problem communicating with a server message
        /// </summary>
        private const string ProblemContactingRemoteServerError = "There was a problem retrieving the information from the remote web server. Please contact support.";

        /// <summary>
        /// Async delegate definition
        /// </summary>
        /// <returns>site statuses</returns>
        private delegate QueryStatusReturn[] RemoteAsyncQueryStatusForAllSites(string authString);

        /// <summary>
        /// Async delegate definition
        /// </summary>
        private delegate void RemoteAsyncAbortSiteReprocess(string authString, int siteId);

        /// <summary>
        /// Async delegate definition  
        /// </summary>
        private delegate void RemoteAsyncDelegateSiteUpdate(string authString,
                                                            string siteDefaults,
                                                            string siteDetails,
                                                            ConfigSeoSettings seoSettings,
                                                            ConfigSiteTuning tuningSettings);

        /// <summary>
        /// Async delegate definition 
        /// </summary>
        private delegate void RemoteAsyncFullSiteUpdate(string authString,
                                                        string siteDefaults,
                                                        string siteDetails,
                                                        ConfigSeoSettings[] seoSettings,
                                                        ConfigSiteTuning[] tuningSettings);

        /// <summary>
        /// Thread processing for site list
        /// </summary>
        private static Thread _thd;

        /// <summary>
        /// flag to abort this thread
        /// </summary>
        private static bool _abortThread;

        /// <summary>
        /// Interlocked instance for spider list flag
        /// </summary>
        private static readonly object SpiderListLocker = new object();

        /// <summary>
        /// Last time the spider list was updated
        /// </summary>
        private static DateTime _dtLastSpiderListUpdate = DateTime.MinValue;

        /// <summary>
        /// Most recent, successful, gotten spider list
        /// </summary>
        private static List<string> _lastSuccessfulSpiderList;

        /// <summary>
        /// Starts the automatic site list update thread
        /// </summary>
        public static void StartThread() {
            // The thread is created once and started only while it is Unstarted, so repeated calls
            // never start a second worker. A thread that has already ended is not restarted.
            if (_thd == null)
                _thd = new Thread(DoWork);

            if (_thd.ThreadState == ThreadState.Unstarted) {
                _abortThread = false;
                _thd.IsBackground = true;
                _thd.Name = "ServiceCommunication";
                _thd.Start();
            }
        }

        /// <summary>
        /// Stops the service communication thread
        /// </summary>
        public static void StopThread() {
            // This only sets a flag. The worker notices it at its next one-second check or before
            // the next server, and an exchange with a server already in progress runs to
            // completion first.
            _abortThread = true;
        }

        /// <summary>
        /// Main thread worker
        /// </summary>
        private static void DoWork() {
            try {
                //Wait 15 seconds before doing first tick
                var elapsedTimeSpan = new TimeSpan();
                var startTime = DateTime.Now;
                // The first pass is delayed so the site does not contact servers while it is still
                // starting up.
                do {
                    if (_abortThread) {
                        return;
                    }
                    Thread.Sleep(1000);
                    elapsedTimeSpan = DateTime.Now.Subtract(startTime);
                } while (elapsedTimeSpan.Seconds < 15);

                // Each pass runs ReTransmit and then waits, so the time between passes is the wait
                // plus however long the pass took.
                while (!_abortThread) {
                    // A failed pass is logged and the loop goes on, so one bad pass does not end
                    // the thread for the life of the application.
                    try {
                        ReTransmit();
                    } catch (Exception ex) {
                        Log.SSWeb.AddException(ex, LogLevels.Fatal);
                    }
                    startTime = DateTime.Now;
                    do {
                        if (_abortThread) {
                            return;
                        }
                        Thread.Sleep(1000);
                        elapsedTimeSpan = DateTime.Now.Subtract(startTime);
                    } while (elapsedTimeSpan.Minutes < 15);
                }
            } catch (Exception ex) {
                Log.SSWeb.AddException(ex, LogLevels.Fatal);
            }
        }

        /// <summary>
        /// Secondary thread worker function
        /// </summary>
        private static void ReTransmit() {
            ConfigServer[] servers = ConfigServer.GetAll();
            // The defaults string is built once per pass and the same text goes to every server.
            var siteDefaults = GetDefaultSettings();
            foreach (var server in servers) {
                // An abort is honoured between servers, never partway through one.
                if (_abortThread) {
                    break;
                }
                try {
                    Log.ServiceCommunication.Add(string.Format("Sending site list to {0}", server.Name));
                    var mrs = (ISiteList)Activator.GetObject(typeof(ISiteList), "tcp://" + server.IP + ":50003/SiteList");
                    try {
                        // A failure here is logged on its own so that the site list is still sent.
                        // GetServerStatus also sends its own alert e-mail, so an unreachable
                        // server can produce two e-mails in one pass.
                        GetServerStatus(server.ID);
                    } catch (Exception ex) {
                        Log.SSWeb.AddException(ex, LogLevels.Fatal);
                    }
                    var queryStatusForAllSites = new RemoteAsyncQueryStatusForAllSites(mrs.QueryStatusForAllSites);
                    // The call runs asynchronously and is polled, so the worker can give up after
                    // five minutes instead of blocking on the remoting call.
                    var canceCheckResult = queryStatusForAllSites.BeginInvoke(server.ServiceKey, null, null);
                    var dtCheckStart = DateTime.Now;
                    while (!canceCheckResult.IsCompleted) {
                        Thread.Sleep(5);
                        if (DateTime.Now.Subtract(dtCheckStart).Minutes >= 5) {
                            throw new Exception(
                                string.Format("5 Minute timeout reached getting site status from {0} ({1})", server.Name, server.IP));
                        }
                    }
                    // EndInvoke rethrows any exception raised by the remote call. The outer catch
                    // then logs it and sends the "could not be contacted" e-mail.
                    var remoteSites = queryStatusForAllSites.EndInvoke(canceCheckResult);
                    // Sites are read from the local configuration and matched to the remote
                    // statuses by SiteID. A site with no remote status is left unchanged.
                    foreach (var site in server.GetSites()) {
                        try {
                            var settings = site.GetSiteSettings();
                            // A site shown as moving is finished when the remote status comes back
                            // empty. The move fields then become the live values and the Move*
                            // fields are reset.
                            if (settings.CurrentAction.ToLower() == "moving") {
                                Log.Move.Add(string.Format("Site {0} is moving.  Checking status", settings.DomainName));
                                foreach (var remoteStatus in remoteSites) {
                                    if (remoteStatus.SiteID == settings.SiteID) {
                                        Log.Move.Add(string.Format("Site {0} is moving.  Remote status is {1}:{2}", settings.DomainName, remoteStatus.Status, remoteStatus.MoveStatus));
                                        // An empty remote status means the move has completed on
                                        // the destination server.
                                        if (remoteStatus.Status == "") {
                                            settings.MoveStatus = remoteStatus.MoveStatus;
                                            settings.CurrentAction = remoteStatus.Status;
                                            settings.MoveDestIP = string.Empty;
                                            // ServerID is taken from MoveServerID before
                                            // MoveServerID is zeroed. Reversing these two lines
                                            // would lose the destination.
                                            settings.ServerID = settings.MoveServerID;
                                            settings.MoveServerID = 0;
                                            settings.SmarterLogPath = settings.MoveSmarterLogPath;
                                            settings.MoveSmarterLogPath = string.Empty;
                                            // Log locations are replaced only when move locations
                                            // exist, so an empty move list keeps the current
                                            // locations.
                                            if (settings.MoveLogLocations.Count > 0)
                                                settings.LogLocations = new List<ConfigLogLocation>(settings.MoveLogLocations);
                                            settings.MoveLogLocations.Clear();
                                            settings.Save();
                                            // The site record is saved with the new server so that
                                            // UpdateOneSite and later passes send it to the
                                            // destination server.
                                            site.ServerID = settings.ServerID;
                                            site.Save();
                                            UpdateOneSite(site.ID);
                                            break;
                                        } else {
                                            settings.CurrentAction = remoteStatus.Status;
                                            settings.MoveStatus = remoteStatus.MoveStatus;
                                            settings.Save();
                                            break;
                                        }
                                    }
                                }
                            }
                            else if (settings.CurrentAction.ToLower() != "" &&
                                settings.CurrentAction.ToLower() != "disabled" &&
                                settings.CurrentAction.ToLower() != "paused") {
                                foreach (var remoteStatus in remoteSites) {
                                    if (remoteStatus.SiteID == settings.SiteID) {
                                        settings.CurrentAction = remoteStatus.Status;
                                        settings.MoveStatus = remoteStatus.MoveStatus;
                                        settings.Save();
                                        break;
                                    }
                                }
                            }
                        } catch (Exception ex) {
                            Log.Move.AddException(ex, LogLevels.Fatal);
                        }
                    }
                    ConfigSeoSettings[] seoSettings;
                    ConfigSiteTuning[] siteTuning;
                    // GetSiteList fills the SEO and tuning arrays in the same order as the sites
                    // in the returned string.
                    var siteDetails = GetSiteList(server, out seoSettings, out siteTuning);
                    var fullSiteUpdate = new RemoteAsyncFullSiteUpdate(mrs.FullSiteUpdate);
                    var ar = fullSiteUpdate.BeginInvoke(server.ServiceKey, siteDefaults, siteDetails, seoSettings, siteTuning, null, null);
                    var dt = DateTime.Now;
                    while (!ar.IsCompleted) {
                        Thread.Sleep(5);
                        if (DateTime.Now.Subtract(dt).Minutes >= 5) {
                            throw new Exception(string.Format("5 Minute timeout reached sending sites to {0} ({1})", server.Name, server.IP));
                        }
                    }
                    fullSiteUpdate.EndInvoke(ar);
                } catch (Exception ex) {
                    Log.SSWeb.AddException(ex, LogLevels.Fatal);
                    var errText = string.Format("RalveLia: Server {0} could not be contacted. This occurred while updating the site list.", server.Name);
                    // A remote "not authorized" message gets a pointer to the server status page
                    // in place of the raw error text.
                    if (ex.Message.ToLower() == "not authorized")
                        errText += "  It could be due to an MRS Not Authorized exception, which can be diagnosed on the server status page.";
                    else
                        errText += string.Format("  Error was: {0}", ex.Message);
                    // One e-mail is sent per failed server on each pass, so a server that stays
                    // down produces one e-mail every interval.
                    MiscFunctions.SendErrorEmail("RalveLia: Server could not be contacted", errText);
                }
            }
        }

        /// <summary>
        /// Checks the status of a server and sends a notification if it is paused or unreachable
        /// </summary>
        /// <param name="serverId">the id of the server to check</param>
        private static void GetServerStatus(int serverId) {
            var server = ConfigServer.GetOne(serverId);
            try {
                // The metrics call is made only when the server is already known to be active.
                // Otherwise the "could not be contacted" e-mail is sent straight away.
                if (ServiceCheck.IsServerActive(server.ID)) {
                    var mrs = QueryHelperFunctions.GetServerOperationsObject(server.IP, -1);
                    ServerMetrics serverMetrics;
                    using (new RemotingTracker()) {
                        serverMetrics = mrs.GetServerMetrics(server.ServiceKey);
                    }
                    if (serverMetrics.GatherPaused) {
                        var errText = string.Format("RalveLia problem notification: Server {0} is paused.", server.Name);
                        MiscFunctions.SendErrorEmail("RalveLia: Server is Paused", errText);
                    }
                } else {
                    var errText = string.Format("RalveLia problem notification: Server {0} could not be contacted.", server.Name);
                    MiscFunctions.SendErrorEmail("RalveLia: Server could not be contacted", errText);
                }
            } catch {
                var errText = string.Format("RalveLia problem notification: Server {0} could not be contacted.", server.Name);
                MiscFunctions.SendErrorEmail("RalveLia: Server could not be contacted", errText);
            }
        }

        /// <summary>
        /// Gets a list of default settings
        /// </summary>
        /// <returns>default settings</returns>
        private static string GetDefaultSettings() {
            var settings = AppConfigFile.Settings;
            try {
                var result = new StringBuilder();
                result.Append("OK: ");

                // Invariant culture keeps numbers free of locale group separators in the wire
                // format.
                result.Append(settings.DefaultMaxMonthsHistory.ToString(CultureInfo.InvariantCulture));
                result.Append('|');
                result.Append(settings.DefaultMaxSpaceMegs.ToString(CultureInfo.InvariantCulture));
                result.Append('|');
                result.Append(settings.DefaultSMTPServer.Replace(",", "@@COMMA@@").Replace("|", "@@PIPE"));
                result.Append('|');
                // The first flag puts a comma only between items, so an empty list gives an empty
                // field between two pipes.
                var first = true;
                foreach (string e in settings.PageExtensions) {
                    if (first) {
                        first = false;
                    }
                    else {
                        result.Append(',');
                    }
                    result.Append(e.Replace(",", "@@COMMA@@").Replace("|", "@@PIPE"));
                }
                result.Append('|');
                first = true;
                foreach (string e in settings.DynamicPageExtensions) {
                    if (first) {
                        first = false;
                    }
                    else {
                        result.Append(',');
                    }
                    result.Append(e.Replace(",", "@@COMMA@@").Replace("|", "@@PIPE"));
                }
                result.Append('|');
                first = true;
                foreach (string e in settings.DownloadExtensions) {
                    if (first) {
                        first = false;
                    }
                    else {
                        result.Append(',');
                    }
                    result.Append(e.Replace(",", "@@COMMA@@").Replace("|", "@@PIPE"));
                }
                result.Append('|');
                first = true;
                foreach (string e in settings.DocumentExtensions) {
                    if (first) {
                        first = false;
                    }
                    else {
                        result.Append(',');
                    }
                    result.Append(e.Replace(",", "@@COMMA@@").Replace("|", "@@PIPE"));
                }
                result.Append('|');
                first = true;
                foreach (string e in settings.HackAttemptExtensions) {
                    if (first) {
                        first = false;
                    }
                    else {
                        result.Append(',');
                    }
                    result.Append(e.Replace(",", "@@COMMA@@").Replace("|", "@@PIPE"));
                }
                result.Append('|');
                first = true;
                foreach (string e in settings.ImageExtensions) {
                    if (first) {
                        first = false;
                    }
                    else {
                        result.Append(',');
                    }
                    result.Append(e.Replace(",", "@@COMMA@@").Replace("|", "@@PIPE"));
                }
                result.Append('|');
                result.Append(settings.DefaultLogFileDays.ToString(CultureInfo.InvariantCulture));
                result.Append('|');
                result.Append(settings.DefaultSmarterLogFileMonths.ToString(CultureInfo.InvariantCulture));
                result.Append('|');
                // The string always ends with '|'.
                return result.ToString();
            } catch (Exception ex) {
                // On failure the server receives "ERROR: " plus the message in place of the
                // defaults, instead of the exception being thrown.
                return "ERROR: " + ex.Message;
            }
        }

        /// <summary>
        /// Gets a list of sites for a particular server
        /// </summary>
        /// <param name="server">Server instance</param>
        /// <param name="seoSettingsArr">out variable for seo settings array</param>
        /// <param name="tuningSettingsArr">out variable for site tuning settings array</param>
        /// <returns>List of sites</returns>
        private static string GetSiteList(ConfigServer server, out ConfigSeoSettings[] seoSettingsArr,
            out ConfigSiteTuning[] tuningSettingsArr) {
            var seoList = new List<ConfigSeoSettings>();
            var tuningList = new List<ConfigSiteTuning>();

            var sbResult = new StringBuilder();
            var numResults = 0;
            // The out arrays start empty, so the error path still returns arrays instead of null.
            seoSettingsArr = new ConfigSeoSettings[0];
            tuningSettingsArr = new ConfigSiteTuning[0];
            try {
                // Include all sites that belong to a particular ServerID
                var sites = server.GetSites();

                sbResult.Append("OK: ");
                // With no sites the result is just "OK: " and both arrays are empty.
                foreach (var site in sites.Select(site => site.GetSiteSettings())) {
                    System.Threading.Thread.Sleep(1);
                    // The separator goes only between sites, never before the first one.
                    if (numResults > 0) sbResult.Append("|");
                    // This appends whatever the settings object's ToString produces. That text is
                    // the site record sent to the server.
                    sbResult.Append(site);
                    numResults++;
                    var seoSettings = new ConfigSeoSettings {
                        siteId = site.SiteID,
                        enabled = site.SeoEnabled,
                        maxCampaigns = site.SeoMaxCampaigns,
                        maxCompetitors = site.SeoMaxCompetitors,
                        maxKeywords = site.SeoMaxKeywords,
                        maxRankingToRetrieve = site.SeoMaxRankingToRetrieve,
                        disabledSearchEngineIds = site.SeoDisabledSearchEngines
                    };
                    seoList.Add(seoSettings);
                    tuningList.Add(site.siteTuning);
                }
                // The arrays are assigned only after every site has been added. An exception
                // partway leaves them empty while the string becomes "ERROR: ...".
                seoSettingsArr = seoList.ToArray();
                tuningSettingsArr = tuningList.ToArray();
                return sbResult.ToString();
            } catch (Exception ex) {
                return string.Format("ERROR: {0}", ex.Message);
            }
        }

        #region Query Grouping

        /// <summary>
        /// Parses a string into a QueryGroupOptions enum
        /// </summary>
        /// <param name="groupBy">string to be parsed</param>
        /// <returns>QueryGroupOptions enum</returns>
        public static QueryGroupOptions ParseGroupOption(string groupBy) {
            var group = QueryGroupOptions.None;
            // Weekday is tested before "week", and "dayofweek" before "day", so those longer names
            // are not taken by the shorter prefixes.
            if (groupBy.StartsWithInvariant("dayofweek") || groupBy.StartsWithInvariant("weekday")) {
                group = QueryGroupOptions.ByWeekday;
            }
            else if (groupBy.StartsWithInvariant("hour")) {
                group = QueryGroupOptions.ByHour;
            }
            else if (groupBy.StartsWithInvariant("week")) {
                group = QueryGroupOptions.ByWeek;
            }
            else if (groupBy.StartsWithInvariant("month")) {
                group = QueryGroupOptions.ByMonth;
            }
            else if (groupBy.StartsWithInvariant("quarter")) {
                group = QueryGroupOptions.ByQuarter;
            }
            else if (groupBy.StartsWithInvariant("oneresult")) {
                group = QueryGroupOptions.OneResult;
            }
            else if (groupBy.StartsWithInvariant("day") || groupBy.StartsWithInvariant("daily")) {
                group = QueryGroupOptions.ByDay;
            }
            // Unrecognized or empty input returns None.
            return group;
        }

        #endregion Query Grouping

        #region Queries

        /// <summary>
        /// Runs a query and waits for the results
        /// </summary>
        /// <param name="serverId">ServerID to run the query on</param>
        /// <param name="functionName">Interface function to run</param>
        /// <param name="inputs">Inputs to include in the query</param>
        /// <returns>QueryResult if found, otherwise null</returns>
        public static QueryResult RunQueryAndWait(int serverId, string functionName, QueryFunctionInputs inputs) {
            QueryResult results;
            try {
                var server = ConfigServer.GetOne(serverId);
                var uriString = string.Format("tcp://{0}:50003/SSQuery", server.IP);
                var query = (IQuery)Activator.GetObject(typeof(IQuery), uriString);
                var sinkProperties = ChannelServices.GetChannelSinkProperties(query);
                // These sink properties apply to this proxy's channel. socketCacheTimeout 0 stops
                // an idle cached socket from being reused for this query.
                // Mono's channel sink properties are read-only; the stopwatch below still ends the wait.
                if (sinkProperties != null) try {
                    // Raise the default timeouts to the configured query timeout
                    sinkProperties["timeout"] = XmlAppSettings.QueryTimeoutSeconds * 1000;
                    sinkProperties["connectionTimeout"] = XmlAppSettings.QueryTimeoutSeconds * 1000;
                    sinkProperties["retryCount"] = 5;
                    sinkProperties["socketCacheTimeout"] = 0;
                } catch (NotSupportedException) { }
                var stopWatch = new System.Diagnostics.Stopwatch();
                stopWatch.Start();
                // The event is never set, so Wait(250) acts as a 250 ms pause between status
                // polls.
                var waitHandle = new System.Threading.ManualResetEventSlim();
                var id = query.EnqueueQuery(functionName, JsonConvert.SerializeObject(inputs));
                waitHandle.Wait(250);
                QueryResult qr;
                while (true) {
                    qr = JsonConvert.DeserializeObject<QueryResult>(query.GetQueryStatus(id));
                    if (qr.Completed) {
                        results = JsonConvert.DeserializeObject<QueryResult>(query.GetQueryResults(id));
                        break;
                    }
                    // The stopwatch starts before the query is queued, so the queueing call counts
                    // toward the timeout.
                    if (stopWatch.Elapsed.TotalSeconds > XmlAppSettings.QueryTimeoutSeconds) {
                        try {
                            // Errors from the abort are ignored because the result is null either
                            // way.
                            query.AbortQuery(id);
                        } catch { }
                        results = null;
                        break;
                    }
                    waitHandle.Wait(250);
                }
            } catch {
                results = null;
            }
            return results;
        }

        #endregion Queries

        #region Query Cache

        /// <summary>
        /// Clears the query cache for a single site
        /// </summary>
        /// <param name="siteId">SiteID to clear</param>
        public static void ClearQuerySiteCache(string siteId) {
            try {
                // Keys are collected first and removed in a second loop, so the cache is not
                // changed while it is being enumerated.
                var del = new List<string>();
                // With no HTTP request, for example when called from the background thread, there
                // is no cache to clear and nothing happens.
                if (HttpContext.Current == null) {
                    return;
                }
                if (HttpContext.Current.Cache == null) {
                    return;
                }
                foreach (System.Collections.DictionaryEntry cache in HttpContext.Current.Cache) {
                    if (cache.Key.ToString().IndexOf("(" + siteId + ",") >= 0)
                        del.Add(cache.Key.ToString());
                }
                foreach (var s in del) {
                    HttpContext.Current.Cache.Remove(s);
                }
            } catch { }
        }

        #endregion Query Cache

        #region Site Tuning

        /// <summary>
        /// Gets the list of Spider names that ralvelia is tuned to ignore
        /// </summary>
        /// <param name="siteId">the id of the site we are interested in getting spiders for</param>
        /// <returns>list of spider names</returns>
        public static List<string> GetSpiderList(int siteId) {
            //Check for cached version of list to prevent multiple requests to service to get
            //the spider list.  Caller should account for null list.
            if (_lastSuccessfulSpiderList != null &&
                _dtLastSpiderListUpdate.AddMinutes(1) > DateTime.UtcNow) {
                return _lastSuccessfulSpiderList;
            }
            List<string> spiderList = null;
            try {
                var mrs = GetISettings(siteId);
                using (new RemotingTracker()) {
                    spiderList = mrs.GetSpiderList();
                }
                // Only a non-empty list replaces the cache, so an empty reply never clears a good
                // list.
                if (spiderList != null && spiderList.Count > 0) {
                    using (SpiderListLocker.FullLock()) {
                        _lastSuccessfulSpiderList = spiderList;
                        // UTC is used on both sides of the one-minute check, so clock changes for
                        // daylight saving do not affect it.
                        _dtLastSpiderListUpdate = DateTime.UtcNow;
                    }
                }
            } catch (Exception ex) {
                Log.ServiceCommunication.AddException(ex, LogLevels.Fatal);
            }
            //Check for using last successful one if the remote object can't be reached
            //Throw an exception if there are no successful spider lists (server is inaccessible)
            if (spiderList == null || spiderList.Count == 0) {
                if (_lastSuccessfulSpiderList != null)
                    spiderList = _lastSuccessfulSpiderList;
                else
                    throw new Exception(ProblemContactingRemoteServerError);
            }
            return spiderList;
        }

        /// <summary>
        /// Determines if a remote server is currently generating sample seo data
        /// </summary>
        /// <param name="siteId">the id of the site we are interested in getting spiders for</param>
        /// <returns>true if creating sample seo data, otherwise false</returns>
        public static bool IsCreatingSampleSeo(int siteId) {
            try {
                var mrs = GetISettings(siteId);
                using (new RemotingTracker()) {
                    return mrs.IsCreatingSampleSeo(siteId);
                }
            } catch (Exception ex) {
                Log.ServiceCommunication.AddException(ex, LogLevels.Fatal);
                throw new Exception(ProblemContactingRemoteServerError);
            }
        }

        /// <summary>
        /// Queues creating sample seo data
        /// </summary>
        /// <param name="siteId">the id of the site we are interested in queueing sample seo data</param>
        public static void QueueCreateSampleSeo(int siteId) {
            try {
                var mrs = GetISettings(siteId);
                using (new RemotingTracker()) {
                    mrs.QueueCreateSampleSeo(siteId);
                }
            } catch (Exception ex) {
                Log.ServiceCommunication.AddException(ex, LogLevels.Fatal);
                throw new Exception(ProblemContactingRemoteServerError);
            }
        }

        #endregion Site Tuning

        #region SEO

        /// <summary>
        /// Gets the competitors from MSN or yahoo search engine
        /// </summary>
        /// <param name="siteId">the id of the site we are interested in getting competitors for</param>
        /// <param name="siteUrl">the site url we are interested in getting competitors for</param>
        /// <param name="resultCount">number of items to retrieve</param>
        /// <returns>list of competing sites</returns>
        public static List<SeoCompetitor> GetCompetitors(int siteId, string siteUrl, int resultCount) {
            try {
                var mrs = GetISettings(siteId);
                using (new RemotingTracker()) {
                    return mrs.GetCompetitors(siteUrl, resultCount);
                }
            } catch (Exception ex) {
                Log.ServiceCommunication.AddException(ex, LogLevels.Fatal);
                throw new Exception(ProblemContactingRemoteServerError);
            }
        }

        /// <summary>
        /// Starts a Query against yahoo for a key word list
        /// </summary>
        /// <param name="siteId">the id of the site we are interested in getting competitors for</param>
        /// <param name="siteUrl">the site url we are interested in getting keywords for</param>
        public static void StartGetKeywords(int siteId, string siteUrl) {
            try {
                var mrs = GetISettings(siteId);
                using (new RemotingTracker()) {
                    mrs.StartGetKeywordsSafe(siteUrl);
                }
            } catch (Exception ex) {
                Log.ServiceCommunication.AddException(ex, LogLevels.Fatal);
                throw new Exception(ProblemContactingRemoteServerError);
            }
        }

        /// <summary>
        /// Gets the completion percentage for getting keywords from yahoo
        /// </summary>
        /// <param name="siteId">the id of the site we are interested in getting competitors for</param>
        /// <param name="siteUrl">the site url we are interested in getting keywords for</param>
        /// <returns>percent completed</returns>
        public static int GetKeywordStatus(int siteId, string siteUrl) {
            try {
                var mrs = GetISettings(siteId);
                using (new RemotingTracker()) {
                    return mrs.GetKeywordStatus(siteUrl);
                }
            } catch (Exception ex) {
                Log.ServiceCommunication.AddException(ex, LogLevels.Fatal);
                throw new Exception(ProblemContactingRemoteServerError);
            }
        }

        /// <summary>
        /// Gets the yahoo keyword data for a particular site
        /// </summary>
        /// <param name="siteId">the id of the site we are interested in getting competitors for</param>
        /// <param name="siteUrl">the site url we are interested in getting keywords for</param>
        /// <returns>list of keywords</returns>
        public static List<SeoKeyword> GetKeywords(int siteId, string siteUrl) {
            try {
                var mrs = GetISettings(siteId);
                using (new RemotingTracker()) {
                    return mrs.GetKeywordsSafe(siteUrl);
                }
            } catch (Exception ex) {
                Log.ServiceCommunication.AddException(ex, LogLevels.Fatal);
                throw new Exception(ProblemContactingRemoteServerError);
            }
        }

        /// <summary>
        /// Saves the competitors from MSN or yahoo search engine
        /// </summary>
        /// <param name="siteId">the id of the site we are interested in saving competitors collection for</param>
        /// <param name="collection">seo collection to be added to server</param>
        /// <param name="siteInfo">info about the site itself to be save to the server</param>
        /// <param name="keywords">list of seo keywords to be saved to the server</param>
        /// <param name="competitors">list of seo competitor info to be saved</param>
        public static void SetSeoCollection(int siteId, SeoCollection collection, SeoCompetitor siteInfo,
                                                   SeoKeyword[] keywords, SeoCompetitor[] competitors) {
            try {
                var mrs = GetISettings(siteId);
                using (new RemotingTracker()) {
                    mrs.SetSeoCollection(siteId, collection, siteInfo, keywords, competitors);
                }
            } catch (Exception ex) {
                Log.ServiceCommunication.AddException(ex, LogLevels.Fatal);
                throw new Exception(ProblemContactingRemoteServerError);
            }
        }

        /// <summary>
        /// Deletes the competitors collections that have retreived from search engines
        /// </summary>
        /// <param name="siteId">the id of the site we are interested saving competitors collection for</param>
        /// <param name="collectionGuid">unique guid identifier for this collection</param>
        public static void DeleteSeoCollection(int siteId, string collectionGuid) {
            try {
                var mrs = GetISettings(siteId);
                using (new RemotingTracker()) {
                    mrs.DeleteSeoCollection(siteId, collectionGuid);
                }
            } catch (Exception ex) {
                Log.ServiceCommunication.AddException(ex, LogLevels.Fatal);
                throw new Exception(ProblemContactingRemoteServerError);
            }
        }

        /// <summary>
        /// Get the information of what search engines are supported in the SEO engine
        /// </summary>
        /// <param name="serverId">the id of the server we are interested in</param>
        /// <returns>list of search engines indexed by search engine id</returns>
        public static SeoSearchEngine[] GetSeoSearchEngines(int serverId) {
            try {
                var mrs = GetISettingsFromServer(serverId);
                using (new RemotingTracker()) {
                    return mrs.GetSeoSearchEngines();
                }
            } catch (Exception ex) {
                Log.ServiceCommunication.AddException(ex, LogLevels.Fatal);
                throw new Exception(ProblemContactingRemoteServerError);
            }
        }

        /// <summary>
        /// Gets the site seo settings for the specified site
        /// </summary>
        /// <param name="siteId">site id to get the settings for</param>
        /// <returns>site seo settings to return</returns>
        public static ConfigSeoSettings GetSeoSettings(int siteId) {
            try {
                var mrs = GetISettings(siteId);
                using (new RemotingTracker()) {
                    return mrs.GetSeoSettings(siteId);
                }
            } catch (Exception ex) {
                Log.ServiceCommunication.AddException(ex, LogLevels.Fatal);
                throw new Exception(ProblemContactingRemoteServerError);
            }
        }

        /// <summary>
        /// Deletes the site seo settings from a particular site
        /// </summary>
        /// <param name="siteId">site id to delete the settings for</param>
        public static void DeleteSeoSettings(int siteId) {
            try {
                if (siteId > 0) {
                    var mrs = GetISettings(siteId);
                    using (new RemotingTracker()) {
                        mrs.DeleteSeoSettings(siteId);
                    }
                }
            } catch (Exception ex) {
                Log.ServiceCommunication.AddException(ex, LogLevels.Fatal);
                throw new Exception(ProblemContactingRemoteServerError);
            }
        }

        /// <summary>
        /// Gets the ranking results for previous dates
        /// </summary>
        /// <param name="siteId">the site id to get the rankings for</param>
        /// <returns>query string -> ranking result</returns>
        public static Dictionary<string, int> GetPageRankings(int siteId) {
            try {
                var mrs = GetISettings(siteId);
                using (new RemotingTracker()) {
                    return mrs.GetPageRankings(siteId);
                }
            } catch (Exception ex) {
                Log.ServiceCommunication.AddException(ex, LogLevels.Fatal);
                throw new Exception(ProblemContactingRemoteServerError);
            }
        }

        #endregion SEO

        #region Site Tuning

        /// <summary>
        /// Starts site tuning
        /// </summary>
        /// <param name="siteId">SiteID of the site to start site tuning on</param>
        public static void StartSiteTuning(int siteId) {
            try {
                var mrs = GetISettings(siteId);
                using (new RemotingTracker()) {
                    mrs.StartSiteTuning(siteId);
                }
            } catch (Exception ex) {
                Log.ServiceCommunication.AddException(ex, LogLevels.Fatal);
                throw new Exception(ProblemContactingRemoteServerError);
            }
        }

        /// <summary>
        /// Pauses site tuning
        /// </summary>
        /// <param name="siteIds">SiteID of the site to pause site tuning on</param>
        public static void PauseSiteTuning(List<int> siteIds) {
            foreach (var id in siteIds) {
                try {
                    var mrs = GetISettings(id);
                    using (new RemotingTracker()) {
                        mrs.PauseSiteTuning(id);
                    }
                } catch (Exception ex) {
                    Log.ServiceCommunication.AddException(ex, LogLevels.Fatal);
                    throw new Exception(ProblemContactingRemoteServerError);
                }
            }
        }

        /// <summary>
        /// Stops site tuning
        /// </summary>
        /// <param name="siteId">SiteID of the site to stop site tuning on</param>
        public static void StopSiteTuning(int siteId) {
            try {
                var mrs = GetISettings(siteId);
                using (new RemotingTracker()) {
                    mrs.StopSiteTuning(siteId);
                }
            } catch (Exception ex) {
                Log.ServiceCommunication.AddException(ex, LogLevels.Fatal);
                throw new Exception(ProblemContactingRemoteServerError);
            }
        }

        /// <summary>
        /// Resumes a paused site tuning
        /// </summary>
        /// <param name="siteIds">SiteID of the site to resume site tuning on</param>
        public static void ResumeSiteTuning(List<int> siteIds) {
            foreach (var id in siteIds) {
                try {
                    var mrs = GetISettings(id);
                    using (new RemotingTracker()) {
                        mrs.ResumeSiteTuning(id);
                    }
                } catch (Exception ex) {
                    Log.ServiceCommunication.AddException(ex, LogLevels.Fatal);
                    throw new Exception(ProblemContactingRemoteServerError);
                }
            }
        }

        /// <summary>
        /// Gets the site tuning setting for the specified site
        /// </summary>
        /// <param name="siteId">site id to get the settings for</param>
        /// <returns>site tuning settings to return</returns>
        public static ConfigSiteTuning GetSiteTuningSetting(int siteId) {
            try {
                if (siteId > 0) {
                    var mrs = GetISettings(siteId);
                    using (new RemotingTracker()) {
                        return mrs.GetSiteTuningSetting(siteId);
                    }
                }
                // A site id of zero or less returns null without contacting any server.
                return null;
            } catch (Exception ex) {
                Log.ServiceCommunication.AddException(ex, LogLevels.Fatal);
                throw new Exception(ProblemContactingRemoteServerError);
            }
        }

        /// <summary>
        /// Deletes the site tuning setting from a particular site
        /// </summary>
        /// <param name="siteId">site id to delete the settings for</param>
        public static void DeleteSiteTuningSetting(int siteId) {
            try {
                if (siteId > 0) {
                    var mrs = GetISettings(siteId);
                    using (new RemotingTracker()) {
                        mrs.DeleteSiteTuningSetting(siteId);
                    }
                }
            } catch (Exception ex) {
                Log.ServiceCommunication.AddException(ex, LogLevels.Fatal);
                throw new Exception(ProblemContactingRemoteServerError);
            }
        }

        /// <summary>
        /// Gets the site tuning setting for the logged in user's selected site
        /// </summary>
        /// <returns>the site tuning settings</returns>
        public static ConfigSiteTuning GetSiteTuningSetting() {
            try {
                return GetSiteTuningSetting(Authentication.CurrentUser.SiteID);
            } catch (Exception ex) {
                Log.ServiceCommunication.AddException(ex, LogLevels.Fatal);
                throw new Exception(ProblemContactingRemoteServerError);
            }
        }

        /// <summary>
        /// Gets the site tuning errors for the logged in user's selected site
        /// </summary>
        /// <returns>list of unprocessed site tuning errors</returns>
        public static SiteTuningErrors GetSiteTuningErrors() {
            try {
                return GetSiteTuningErrors(Authentication.CurrentUser.SiteID);
            } catch (Exception ex) {
                Log.ServiceCommunication.AddException(ex, LogLevels.Fatal);
                throw new Exception(ProblemContactingRemoteServerError);
            }
        }

        /// <summary>
        /// Gets the site tuning errors for the specified siteId
        /// </summary>
        /// <param name="siteId">the siteId we need the error for</param>
        /// <returns>list of unprocessed site tuning errors</returns>
        public static SiteTuningErrors GetSiteTuningErrors(int siteId) {
            try {
                var mrs = GetISettings(siteId);
                using (new RemotingTracker()) {
                    return mrs.GetSiteTuningErrors(siteId);
                }
            } catch (Exception ex) {
                Log.ServiceCommunication.AddException(ex, LogLevels.Fatal);
                throw new Exception(ProblemContactingRemoteServerError);
            }
        }

        /// <summary>
        /// Dismisses the specified site tuning errors
        /// </summary>
        /// <param name="siteId">the site to dismiss the tuning errors for</param>
        /// <param name="toDismiss">the tuning ids to dismiss</param>
        public static void DismissSiteTuningErrors(int siteId, int toDismiss) {
            try {
                // The proxy and the first id come from the logged-in user's site, and the siteId
                // argument is passed as the second id.
                var mrs = GetISettings(Authentication.CurrentUser.SiteID);
                var ids = new List<int> { toDismiss };
                using (new RemotingTracker()) {
                    mrs.DismissSiteTuningErrors(Authentication.CurrentUser.SiteID, siteId, ids);
                }
            } catch (Exception ex) {
                Log.ServiceCommunication.AddException(ex, LogLevels.Fatal);
                throw new Exception(ProblemContactingRemoteServerError);
            }
        }

        /// <summary>
        /// Dismisses the specified site tuning errors
        /// </summary>
        /// <param name="siteId">the site to dismiss the tuning errors for</param>
        /// <param name="toDismiss">the tuning ids to dismiss</param>
        public static void DismissSiteTuningErrors(int siteId, List<int> toDismiss) {
            try {
                var mrs = GetISettings(Authentication.CurrentUser.SiteID);
                using (new RemotingTracker()) {
                    mrs.DismissSiteTuningErrors(Authentication.CurrentUser.SiteID, siteId, toDismiss);
                }
            } catch (Exception ex) {
                Log.ServiceCommunication.AddException(ex, LogLevels.Fatal);
                throw new Exception(ProblemContactingRemoteServerError);
            }
        }

        /// <summary>
        /// Sets the site tuning setting for the logged in user's selected site
        /// </summary>
        /// <param name="configSiteTuning">the config site tuning to set</param>
        public static void SetSiteTuning(ConfigSiteTuning configSiteTuning) {
            try {
                // The tuning object's own siteId wins when it is not -1. Otherwise the current
                // user's site is used, and -1 is left when there is no user.
                int siteId = -1;
                if (Authentication.CurrentUser != null) {
                    siteId = Authentication.CurrentUser.SiteID;
                }
                if (configSiteTuning.siteId != -1) {
                    siteId = configSiteTuning.siteId;
                }
                var mrs = GetISettings(siteId);
                using (new RemotingTracker()) {
                    mrs.SaveSiteTuning(siteId, configSiteTuning);
                }
            } catch (Exception ex) {
                Log.ServiceCommunication.AddException(ex, LogLevels.Fatal);
                throw new Exception(ProblemContactingRemoteServerError);
            }
        }

        #endregion Site Tuning

        #region SEO Settings

        /// <summary>
        /// Sets the site seo settings for an individual site
        /// </summary>
        /// <param name="siteId">site id to get the settings for</param>
        /// <param name="seoSettings">the settigns we want to save for this site</param>
        public static void SaveSeoSettings(int siteId, ConfigSeoSettings seoSettings) {
            try {
                var mrs = GetISettings(siteId);
                using (new RemotingTracker()) {
                    mrs.SaveSeoSettings(siteId, seoSettings);
                }
            } catch (Exception ex) {
                Log.ServiceCommunication.AddException(ex, LogLevels.Fatal);
                throw new Exception(ProblemContactingRemoteServerError);
            }
        }

        #endregion SEO Settings

        #region SEO Retrieval Status

        /// <summary>
        /// Forces seo retrieval to occur as soon as possible
        /// </summary>
        /// <param name="siteId"></param>
        public static void ForceSeoRetrieval(int siteId) {
            try {
                var mrs = GetISettings(siteId);
                using (new RemotingTracker()) {
                    mrs.ForceSeoRetrieval(siteId);
                }
            } catch (Exception ex) {
                Log.ServiceCommunication.AddException(ex, LogLevels.Fatal);
                throw new Exception(ProblemContactingRemoteServerError);
            }
        }

        /// <summary>
        /// Starts seo process retrieval of keywords 
        /// </summary>
        /// <param name="siteId">site id to begin process for</param>
        /// <param name="seedPhrases">the phrases we are using to seed this process</param>
        public static void BeginSeoRelatedKeywordRetrieval(int siteId, string[] seedPhrases) {
            try {
                var mrs = GetISettings(siteId);
                using (new RemotingTracker()) {
                    mrs.BeginSeoRelatedKeywordRetrieval(siteId, seedPhrases);
                }
            } catch (Exception ex) {
                Log.ServiceCommunication.AddException(ex, LogLevels.Fatal);
                throw new Exception("There was a problem communicating with the remote web server. Please contact support.");
            }
        }

        /// <summary>
        /// Starts seo process retrieval of competitors 
        /// </summary>
        /// <param name="siteId">site id to cancel process for</param>
        public static void CancelSeoRelatedKeywordRetrieval(int siteId) {
            try {
                var mrs = GetISettings(siteId);
                using (new RemotingTracker()) {
                    mrs.CancelSeoRelatedKeywordRetrieval(siteId);
                }
            } catch (Exception ex) {
                Log.ServiceCommunication.AddException(ex, LogLevels.Fatal);
                throw new Exception("There was a problem communicating with the remote web server. Please contact support.");
            }
        }

        /// <summary>
        /// Gets the current seo keyword retrieval status
        /// </summary>
        /// <param name="siteId">site id to get status for</param>
        /// <returns>seo retrieval status for this site</returns>
        public static SeoRelatedKeywordProcessingStatus GetSeoRelatedKeywordProcessingStatus(int siteId) {
            try {
                var mrs = GetISettings(siteId);
                using (new RemotingTracker()) {
                    return mrs.GetSeoRelatedKeywordProcessingStatus(siteId);
                }
            } catch (Exception ex) {
                Log.ServiceCommunication.AddException(ex, LogLevels.Fatal);
                throw new Exception(ProblemContactingRemoteServerError);
            }
        }

        /*Competitor Gathering*/

        /// <summary>
        /// Starts seo process retrieval of competitors 
        /// </summary>
        /// <param name="siteId">site id to begin process for</param>
        /// <param name="seedPhrases">the phrases we are using to seed this process</param>
        public static void BeginSeoCompetitorRetrieval(int siteId, string[] seedPhrases) {
            try {
                var mrs = GetISettings(siteId);
                using (new RemotingTracker()) {
                    mrs.BeginSeoCompetitorRetrieval(siteId, seedPhrases);
                }
            } catch (Exception ex) {
                Log.ServiceCommunication.AddException(ex, LogLevels.Fatal);
                throw new Exception("There was a problem communicating with the remote web server. Please contact support.");
            }
        }

        /// <summary>
        /// Starts seo process retrieval of competitors 
        /// </summary>
        /// <param name="siteId">site id to cancel process for</param>
        public static void CancelSeoCompetitorRetrieval(int siteId) {
            try {
                var mrs = GetISettings(siteId);
                using (new RemotingTracker()) {
                    mrs.CancelSeoCompetitorRetrieval(siteId);
                }
            } catch (Exception ex) {
                Log.ServiceCommunication.AddException(ex, LogLevels.Fatal);
                throw new Exception("There was a problem communicating with the remote web server. Please contact support.");
            }
        }

        /// <summary>
        /// Gets the current seo keyword retrieval status
        /// </summary>
        /// <param name="siteId">site id to get status for</param>
        /// <returns>seo retrieval status for this site</returns>
        public static SeoPossibleCompetitorStatus GetSeoCompetitorProcessingStatus(int siteId) {
            try {
                var mrs = GetISettings(siteId);
                using (new RemotingTracker()) {
                    return mrs.GetSeoCompetitorProcessingStatus(siteId);
                }
            } catch (Exception ex) {
                Log.ServiceCommunication.AddException(ex, LogLevels.Fatal);
                throw new Exception(ProblemContactingRemoteServerError);
            }
        }

        /// <summary>
        /// Gets the processing percentage for SEO background thread 
        /// </summary>
        /// <param name="siteId">Id of the site getting status on</param>
        /// <returns>Integer between 0-100 indicating the current progress for the currently processing analyzer</returns>
        public static int GetSoeProcessingPercent(int siteId) {
            try {
                var mrs = GetISettings(siteId);
                using (new RemotingTracker()) {
                    // The current time is converted to the site's local time before it is sent to
                    // the server.
                    return mrs.GetSoeProcessingPercent(siteId, SiteHelper.UtcToLocal(DateTime.UtcNow, siteId));
                }
            } catch (Exception ex) {
                Log.ServiceCommunication.AddException(ex, LogLevels.Fatal);
                throw new Exception(ProblemContactingRemoteServerError);
            }
        }

        /// <summary>
        /// Gets the processing status for SEO background thread 
        /// </summary>
        /// <param name="siteId">Id of the site getting status on</param>
        /// <returns>A collection of status messages for the currently processing analyzer</returns>
        public static SeoProcessingStatusResult[] GetSeoProcessingStatus(int siteId) {
            try {
                var mrs = GetISettings(siteId);
                using (new RemotingTracker()) {
                    return mrs.GetSeoProcessingStatus(siteId);
                }
            } catch (Exception ex) {
                Log.ServiceCommunication.AddException(ex, LogLevels.Fatal);
                throw new Exception(ProblemContactingRemoteServerError);
            }
        }

        /// <summary>
        /// Gets the status back from the service when you force seo retrieval
        /// </summary>
        /// <param name="siteId">the site id to get logs for</param>
        /// <returns>the seo status</returns>
        public static SeoRetrievalStatus GetSeoForcedRetrievalStatus(int siteId) {
            try {
                var mrs = GetISettings(siteId);
                using (new RemotingTracker()) {
                    return mrs.GetSeoForcedRetrievalStatus(siteId);
                }
            } catch (Exception ex) {
                Log.ServiceCommunication.AddException(ex, LogLevels.Fatal);
                throw new Exception(ProblemContactingRemoteServerError);
            }
        }

        #endregion SEO Retrieval Status

        #region SmarterLogs

        /// <summary>
        /// Gets a list of SmarterLogs folders in the specified folder path
        /// </summary>
        /// <param name="siteId">the siteId to get logs from</param>
        /// <param name="siteSmarterLogPath">the folder path to get the logs from</param>
        /// <returns>list of logs folders</returns>
        public static List<string> GetSiteSmarterLogsFolders(int siteId, string siteSmarterLogPath) {
            try {
                var mrs = GetISettings(siteId);
                using (new RemotingTracker()) {
                    return mrs.GetSiteSmarterLogsFolders(siteId, siteSmarterLogPath);
                }
            } catch (Exception ex) {
                Log.ServiceCommunication.AddException(ex, LogLevels.Fatal);
                throw new Exception(ProblemContactingRemoteServerError);
            }
        }

        #endregion SmarterLogs

        #region Check Rankings

        /// <summary>
        /// Checks rankings on the remote server that ralvelia is installed on
        /// </summary>
        /// <param name="serverId">ServerID to check rankings on</param>
        /// <param name="searchEngineId">Search engine ID to check rankings on</param>
        /// <returns>Seo check result</returns>
        public static SeoCheckResult CheckSeo(int serverId, int searchEngineId) {
            try {
                var result = new SeoCheckResult();

                var mrs = GetISettingsFromServer(serverId);
                // This raises the remoting timeout to 900000 ms, which is 15 minutes, because a
                // ranking check can run that long.
                try { ChannelServices.GetChannelSinkProperties(mrs)["timeout"] = 900000; } catch (NotSupportedException) { } // read-only under Mono
                if (mrs == null) {
                    result.Result = false;
                    result.ResultCode = -2;
                    result.Message = "Invalid ServerID";
                } else {
                    using (new RemotingTracker()) {
                        result = mrs.CheckSeo(searchEngineId);
                    }
                }
                return result;
            } catch (Exception ex) {
                Log.ServiceCommunication.AddException(ex, LogLevels.Fatal);
                // Unlike the other wrappers, this message has the full exception text appended.
                throw new Exception(ProblemContactingRemoteServerError + ex.ToString());
            }
        }

        #endregion Check Rankings

        #region Private Methods

        /// <summary>
        /// Gets the ISettings object for the server
        /// </summary>
        /// <param name="serverId">the server id to get it from</param>
        /// <returns>the ISettingsController object</returns>
        private static ISettingsController GetISettingsFromServer(int serverId) {
            var server = ConfigServer.GetOne(serverId);
            var uriString = string.Format("tcp://{0}:50003/SettingsController", server.IP);
            return (ISettingsController)Activator.GetObject(typeof(ISettingsController), uriString);
        }

        /// <summary>
        /// Gets the ISettings object to use from the data store and the siteId
        /// </summary>
        /// <param name="siteId">the id of the site to get the ISettings object for</param>
        /// <returns>ISettings object</returns>
        private static ISettingsController GetISettings(int siteId) {
            // The server is checked for activity before the proxy is built, so callers fail fast
            // with the generic error when the site's server is down.
            var site = ConfigSite.GetOne(siteId);
            if (!ServiceCheck.IsServerActive(site.ServerID)) {
                throw new Exception(ProblemContactingRemoteServerError);
            }
            return GetISettingsFromServer(site.ServerID);
        }

        #endregion Private Methods
    }
}
