/*
 * Sends work to a processing server over .NET Remoting TCP on port 50003: queries to the SSQuery
 * endpoint, and site updates and reprocessing aborts to SiteList. Calls go through a delegate's
 * BeginInvoke and are polled every 5 ms, so the caller can give up after a timeout instead of
 * waiting on the remote call. The ExecuteQuery overloads all funnel into the four-argument
 * version, and the cached and per-site variants build on it after resolving a server IP. Report
 * request status and results come from the local request manager rather than a remote call.
 */
using System;
using System.Collections;
using System.Data;
using System.Runtime.Remoting.Channels;
using System.Threading;
using System.Web;
using RalveLia.Config;
using RalveLia.Config.Remoting.Interfaces;
using RalveLia.Config.Remoting.POCO;
using RalveLia.Config.Utility.Logging;
using EvbeDex.Common.Logging;
using SSWeb.HelperClasses.ServerReporting;
using Log = RalveLia.Config.Utility.Logging.Log;

namespace SSWeb.HelperClasses {
    /// <summary>
    /// Queries, single site updates and report requests sent to the RalveLia processing servers
    /// </summary>
    public static partial class ServiceCommunication {
        /// <summary>
        /// Lets the remote query method run asynchronously through BeginInvoke and EndInvoke.
        /// </summary>
        private delegate QueryDataReturn RemoteAsyncDelegateQuery(string queryText, string[] otherVariables);

        public static QueryDataReturn ExecuteQuery(string serverIp, string query) {
            // The default timeout comes from the settings in seconds and is turned into
            // milliseconds, so 60 becomes 60000.
            return ExecuteQuery(serverIp, query, new string[0], XmlAppSettings.QueryTimeoutSeconds * 1000);
        }

        public static QueryDataReturn ExecuteQuery(string serverIp, string query, int timeoutMs) {
            return ExecuteQuery(serverIp, query, new string[0], timeoutMs);
        }

        public static QueryDataReturn ExecuteQuery(string serverIp, string query, string[] otherVariables) {
            return ExecuteQuery(serverIp, query, otherVariables, XmlAppSettings.QueryTimeoutSeconds * 1000);
        }

        /// <summary>
        /// Runs a query on a server's SSQuery endpoint; a failure, a timeout or no answer throws
        /// </summary>
        public static QueryDataReturn ExecuteQuery(string serverIp, string query, string[] otherVariables, int timeoutMs) {
            // GetObject only builds a proxy; no connection is made until the first call through
            // it.
            var queryObj = (IQuery)Activator.GetObject(typeof(IQuery), string.Format("tcp://{0}:50003/SSQuery", serverIp));
            IDictionary sinkProperties = ChannelServices.GetChannelSinkProperties(queryObj);
            // Mono's channel sink properties are read-only; the wait below ends the call there.
            try { if (sinkProperties != null) sinkProperties["timeout"] = timeoutMs; } catch (NotSupportedException) { }
            QueryDataReturn output;
            var startTime = DateTime.Now;
            try {
                var del = new RemoteAsyncDelegateQuery(queryObj.ExecuteReturnDataReturn);
                // A null variable list is sent as an empty array.
                var call = del.BeginInvoke(query, otherVariables ?? new string[0], null, null);
                // Polls until the call completes or the elapsed time passes timeoutMs; with 2000
                // ms the loop ends at the first check after 2000 ms, and nothing here cancels the
                // pending call.
                while (!call.IsCompleted && DateTime.Now.Subtract(startTime).TotalMilliseconds <= timeoutMs)
                    Thread.Sleep(5);
                if (!call.IsCompleted)
                    throw new Exception("Query timed out");
                output = del.EndInvoke(call);
            } catch (Exception ex) {
                // Logs the real message, server, elapsed milliseconds and query text, then throws
                // a generic error, so callers only ever see ProblemContactingRemoteServerError.
                Log.SSWeb.Add(string.Format("{0} - {1}|Failed:{2}|{3}", ex.Message, serverIp, DateTime.Now.Subtract(startTime).TotalMilliseconds, query), LogLevels.Error);
                throw new Exception(ProblemContactingRemoteServerError);
            }
            // A completed call that returns null is treated as a failure as well.
            if (output == null)
                throw new Exception(ProblemContactingRemoteServerError);
            return output;
        }

        /// <summary>
        /// Runs a query, keeping its answer in the web cache for five minutes; the key holds the server and the query text
        /// </summary>
        public static QueryDataReturn ExecuteQueryWithCache(string serverIp, string query, string[] otherVariables = null) {
            // Server and query are lower-cased, so queries differing only in case share an entry,
            // while the variables are appended as they are; server SRV, query "SELECT 1" and
            // variables a, b give "Query: srv: select 1|a|b".
            var key = "Query: " + serverIp.ToLowerInvariant() + ": " + query.ToLowerInvariant() + (otherVariables == null ? "" : "|" + string.Join("|", otherVariables));
            // Outside a request there is no HttpContext, so the cache is skipped and every call
            // goes to the server.
            var output = HttpContext.Current == null ? null : HttpContext.Current.Cache[key] as QueryDataReturn;
            if (output == null) {
                output = ExecuteQuery(serverIp, query, otherVariables);
                if (HttpContext.Current != null)
                    HttpContext.Current.Cache.Insert(key, output, null, DateTime.Now.AddMinutes(5), TimeSpan.Zero, System.Web.Caching.CacheItemPriority.Low, null);
            }
            // The DataTables are copied so callers can change them without altering the cached
            // answer; MultiResultTables is assigned as it is, not copied.
            return new QueryDataReturn { TableData = output.TableData == null ? null : output.TableData.Copy(), FooterData = output.FooterData == null ? null : output.FooterData.Copy(), MultiResultTables = output.MultiResultTables };
        }

        public static QueryDataReturn ExecuteQueryOnSite(string siteId, string query) {
            // The site id string must convert to an integer; the query goes to the server the site
            // is assigned to.
            return ExecuteQuery(ConfigSite.GetOne(Convert.ToInt32(siteId)).GetServer().IP, query);
        }

        public static QueryDataReturn ExecuteQueryOnSiteWithCache(string siteId, string query, string[] otherVariables = null) {
            return ExecuteQueryWithCache(ConfigSite.GetOne(Convert.ToInt32(siteId)).GetServer().IP, query, otherVariables);
        }

        /// <summary>
        /// True when the server answers its version query
        /// </summary>
        public static bool PingServer(int serverId) {
            try {
                // Uses a fixed 30 second timeout, and any exception, a timeout included, gives
                // false.
                return ExecuteQuery(ConfigServer.GetOne(serverId).IP, "select * from version_info", 30000).TableData != null;
            } catch {
                return false;
            }
        }

        /// <summary>
        /// Sends one site's settings to the server it runs on
        /// </summary>
        /// <returns>"not authorized" when the server refused the key, else ""</returns>
        public static string UpdateOneSite(int siteId) {
            var site = ConfigSite.GetOne(siteId);
            var server = ConfigServer.GetOne(site.ServerID);
            var settings = site.GetSiteSettings();
            var seoSettings = new ConfigSeoSettings {
                siteId = settings.SiteID,
                enabled = settings.SeoEnabled,
                maxCampaigns = settings.SeoMaxCampaigns,
                maxCompetitors = settings.SeoMaxCompetitors,
                maxKeywords = settings.SeoMaxKeywords,
                maxRankingToRetrieve = settings.SeoMaxRankingToRetrieve,
                disabledSearchEngineIds = settings.SeoDisabledSearchEngines
            };
            Log.ServiceCommunication.Add(string.Format("Updating site {0} on {1}", siteId, server.Name));
            try {
                var siteList = (ISiteList)Activator.GetObject(typeof(ISiteList), string.Format("tcp://{0}:50003/SiteList", server.IP));
                var del = new RemoteAsyncDelegateSiteUpdate(siteList.SiteUpdate);
                // The server key travels with the call; a server refusing it shows up as an
                // exception whose message is checked in the catch below.
                var ar = del.BeginInvoke(server.ServiceKey, GetDefaultSettings(), "OK: " + settings, seoSettings, settings.siteTuning, null, null);
                var started = DateTime.Now;
                // Polls every 5 ms and gives up after five minutes by throwing, which the catch
                // below logs.
                while (!ar.IsCompleted) {
                    Thread.Sleep(5);
                    if (DateTime.Now.Subtract(started).TotalMinutes >= 5)
                        throw new Exception(string.Format("5 Minute timeout reached sending site to {0} ({1})", server.Name, server.IP));
                }
                del.EndInvoke(ar);
            } catch (Exception ex) {
                Log.ServiceCommunication.AddException(ex, LogLevels.Fatal);
                // Only a "not authorized" message, in any case, is reported back; every other
                // failure is logged and the method still returns an empty string.
                if (ex.Message.ToLower() == "not authorized")
                    return "not authorized";
            }
            return "";
        }

        /// <summary>
        /// Asks the site's server to stop reprocessing the site's logs
        /// </summary>
        public static void AbortOneSiteReprocessing(int siteId) {
            var server = ConfigSite.GetOne(siteId).GetServer();
            var siteList = (ISiteList)Activator.GetObject(typeof(ISiteList), string.Format("tcp://{0}:50003/SiteList", server.IP));
            var del = new RemoteAsyncAbortSiteReprocess(siteList.AbortSiteReprocess);
            // EndInvoke straight after BeginInvoke blocks until the server answers, so this call
            // is synchronous and has no timeout of its own.
            del.EndInvoke(del.BeginInvoke(server.ServiceKey, siteId, null, null));
        }

        /// <summary>
        /// Report requests are tracked by the web site's request manager; the site id names the requester
        /// </summary>
        public static ReportRequestStatus GetReportRequestStatus(int siteId, string requestGuid) {
            return ServerQueryRequestManager.GetReportRequestStatus(requestGuid);
        }

        public static QueryDataReturn[] GetReportRequestResults(int siteId, string requestGuid) {
            return ServerQueryRequestManager.GetReportRequestResults(requestGuid);
        }
    }
}
