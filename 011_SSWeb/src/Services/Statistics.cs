/*
 * Exposes site and server activity statistics as an ASMX web service. Each public method first
 * checks the caller's credentials, then runs a named query on a server through
 * ServiceCommunication.RunQueryAndWait and maps the returned rows onto the nested structs. The
 * result is wrapped in a struct that carries Result, ResultCode and Message. Errors come back as
 * values rather than exceptions: ResultCode is -403 for failed authentication, -1 for a missing
 * site or a failed query, and 1 for success. GetActivityForSite reuses GetActivityForSiteGrouped
 * with the "oneresult" grouping and reshapes its first row. The site-level methods accept site
 * users through VerifyCredentials, while the server-wide method accepts only system credentials.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Web;
using System.Web.Services;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.Remoting.POCO;
using EvbeDex.Common.Attributes;
using SSWeb.HelperClasses;
using System.Data;

namespace SSWeb.Services
{
    /// <summary>
    /// The class keeps no fields of its own, so each web method call stands alone and depends only
    /// on its arguments and the shared configuration and query services.
    /// </summary>
    [WebService(Namespace = "http://www.vendor.example/ralvelia/Statistics.asmx", Description = "This web service contains methods that return basic activity statistics (hits, visits, views, and bandwidth) for sites and servers in your RalveLia installation.")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [ToolboxItem(false)]
    public class Statistics : WebService
    {
        /// <summary>
        /// Server-wide totals are available only to callers who pass
        /// ServiceFunctions.AuthenticateWithException. Unlike the site methods, there is no
        /// fallback to site users here.
        /// </summary>
        [EvbeDex.Common.Attributes.WebMethodInput("authUserName", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("authPassword", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("ServerID", "The numerical ID of the server to query, as defined in your RalveLia installation.")]
        [EvbeDex.Common.Attributes.WebMethodInput("StartDate", "The date from which the query should start calculating (inclusive).")]
        [EvbeDex.Common.Attributes.WebMethodInput("EndDate", "The date to which the query should calculate (inclusive).")]
        [WebMethod(Description = "Returns grand total activity stats for all the sites on a single server.")]
        public ActivityResultGroup GetActivityForServer(string authUserName, string authPassword, int ServerID, DateTime StartDate, DateTime EndDate)
        {
            try
            {
                // Failure is signalled by an exception, so the catch below turns the exception's
                // own message into a -403 result instead of letting it reach the SOAP caller.
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (Exception ex)
            {
                return new ActivityResultGroup { Result = false, ResultCode = -403, Message = ex.Message };
            }
            // A second try block keeps query failures, reported as -1, apart from authentication
            // failures, reported as -403.
            try
            {
                // Async = false together with RunQueryAndWait makes the call block until TableData
                // is ready. No SiteID or GroupBy is set, so the rows cover every site on the given
                // server.
                List<QueryResultRow> rows = ServiceCommunication.RunQueryAndWait(ServerID, "/Activity/ActivityAllSites_Total", 
                    new QueryFunctionInputs { DateStart = StartDate, DateStop = EndDate, Async = false }).TableData;

                // Each query row becomes one ActivityResult, and the site ID and name are taken
                // from the row itself. An empty row list therefore still yields Result true with
                // an empty Items array.
                ActivityResult[] results = (from dr in rows
                                       select new ActivityResult
                                       {
                                           SiteID = dr.ID,
                                           SiteName = dr.Name,
                                           Hits = dr.Hits,
                                           Views = dr.Views,
                                           Visits = dr.Visits,
                                           BandwidthBytes = dr.BandwidthBytes,
                                           RawBandwidthBytes = dr.RawBandwidthBytes
                                       }).ToArray();

                return new ActivityResultGroup
                {
                    Result = true,
                    ResultCode = 1,
                    Items = results
                };
            }
            catch (Exception ex)
            {
                // The fixed text and the exception message are joined directly, so Message carries
                // both.
                return new ActivityResultGroup
                {
                    Result = false,
                    ResultCode = -1,
                    Message = "An error occurred while executing the query." + ex.Message
                };
            }
        }

        /// <summary>
        /// Returns a single grand-total ActivityResult for one site, built on top of
        /// GetActivityForSiteGrouped.
        /// </summary>
        [EvbeDex.Common.Attributes.WebMethodInput("authUserName", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("authPassword", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("SiteID", "The numerical ID of the site to query, as defined in your RalveLia installation.")]
        [EvbeDex.Common.Attributes.WebMethodInput("StartDate", "The date from which the query should start calculating (inclusive).")]
        [EvbeDex.Common.Attributes.WebMethodInput("EndDate", "The date to which the query should calculate (inclusive).")]
        [WebMethod(Description = "Returns grand total activity stats for a single site.  This function can be called by the system administrator or by a site administrator.")]
        public ActivityResultGroup GetActivityForSite(string authUserName, string authPassword, int SiteID, DateTime StartDate, DateTime EndDate)
        {
            // Authentication, the site lookup and query errors are all handled inside the grouped
            // call, so this method passes on that call's -403 and -1 codes unchanged.
            ActivityItemResult rslt = GetActivityForSiteGrouped(authUserName, authPassword, SiteID, StartDate, EndDate, "oneresult");
            if (!rslt.Result)
            {
                // On failure Items is set to an empty array, not null, so callers can read
                // Items.Length without a null check.
                return new ActivityResultGroup { Items = new ActivityResult[]{}, Message = rslt.Message, Result = rslt.Result, ResultCode = rslt.ResultCode };
            }

            // A successful query that returned no rows also gives an empty Items array. Result and
            // ResultCode are copied from the grouped call, which is true and 1 in that case.
            if (rslt.Items.Length == 0)
            {
                return new ActivityResultGroup { Items = new ActivityResult[] { }, Message = rslt.Message, Result = rslt.Result, ResultCode = rslt.ResultCode };
            }

            // Only the first row is used, and its Date is dropped because ActivityResult has no
            // date field. Message is reset to an empty string on success.
            return new ActivityResultGroup
            {
                Items = new ActivityResult[] { new ActivityResult { BandwidthBytes = rslt.Items[0].BandwidthBytes, RawBandwidthBytes = rslt.Items[0].RawBandwidthBytes, Hits = rslt.Items[0].Hits, SiteID = rslt.Items[0].SiteID, SiteName = rslt.Items[0].SiteName, Views = rslt.Items[0].Views, Visits = rslt.Items[0].Visits } },
                Message = String.Empty,
                Result = true,
                ResultCode = 1
            };
        }

        /// <summary>
        /// Returns one ActivityItem per time period of the chosen grouping. Both the system
        /// administrator and the site's own users are accepted.
        /// </summary>
        [EvbeDex.Common.Attributes.WebMethodInput("authUserName", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("authPassword", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("siteId", "The numerical ID of the site to query, as defined in your RalveLia installation.")]
        [EvbeDex.Common.Attributes.WebMethodInput("startDate", "The date from which the query should start calculating (inclusive).")]
        [EvbeDex.Common.Attributes.WebMethodInput("endDate", "The date to which the query should calculate (inclusive).")]
        [EvbeDex.Common.Attributes.WebMethodInput("groupBy", "The method of grouping the resulting data.  The values for this variable can be one of:<ul><li>hour</li><li>day</li><li>week</li><li>month</li><li>quarter</li><li>dayofweek</li><li>oneresult</li></ul>")]
        [WebMethod(Description = "Returns activity stats for a site, grouped by a specific time period.  This allows you to retrieve activity by day, month, etc.  This function can be called by the system administrator or a site user.")]
        public ActivityItemResult GetActivityForSiteGrouped(string authUserName, string authPassword, int siteId, DateTime startDate, DateTime endDate, string groupBy)
        {
            // Passing true for both flags means system credentials, or any user of this site whose
            // name and password match, are enough.
            if (!VerifyCredentials(authUserName, authPassword, siteId, true, true))
                return new ActivityItemResult { Result = false, ResultCode = -403, Message = "Not Authenticated" };

            // The lookup comes after the credential check, so a caller who fails authentication
            // gets -403 even when the site ID does not exist.
            var site = ConfigSite.GetOneNoException(siteId);
            // A null site means the lookup failed, and the method stops with -1 before any query
            // is sent.
            if (site == null)
                return new ActivityItemResult { Result = false, ResultCode = -1, Message = String.Format("Failed to retrieve the site with id {0}", siteId) };

            try
            {
                // Parsing groupBy sits inside the try block, so any exception it raises is caught
                // below and reported as -1 with the exception text.
                QueryGroupOptions group = ServiceCommunication.ParseGroupOption(groupBy);

                // The query runs on the server that hosts the site (site.ServerID) and is narrowed
                // to this site by SiteID.
                List<QueryResultRow> rows = ServiceCommunication.RunQueryAndWait(site.ServerID, "/Activity/Totals", 
                    new QueryFunctionInputs { DateStart = startDate, DateStop = endDate, Async = false, GroupBy = group, SiteID = siteId }).TableData;

                // SiteID and SiteName come from the request and the configured site, not from the
                // row. A row whose Date is null gets DateTime.MinValue through GetValueOrDefault.
                ActivityItem[] results = (from dr in rows select new ActivityItem { SiteID = siteId, SiteName = site.Name, Date = dr.Date.GetValueOrDefault(), Hits = dr.Hits, Views = dr.Views, Visits = dr.Visits, BandwidthBytes = dr.BandwidthBytes, RawBandwidthBytes = dr.RawBandwidthBytes }).ToArray();

                return new ActivityItemResult { Result = true, ResultCode = 1, Items = results };

            }
            catch (Exception ex)
            {
                return new ActivityItemResult
                {
                    Result = false,
                    ResultCode = -1,
                    Message = "An error occurred while executing the query." + ex.Message
                };
            }
        }

        /// <summary>
        /// Same flow as GetActivityForSiteGrouped (same credential check, site lookup and error
        /// codes), but it runs the "/Visitors/ReturnVisitRatio" query and returns VisitsItem rows.
        /// </summary>
        [EvbeDex.Common.Attributes.WebMethodInput("authUserName", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("authPassword", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("siteId", "The numerical ID of the site to query, as defined in your RalveLia installation.")]
        [EvbeDex.Common.Attributes.WebMethodInput("startDate", "The date from which the query should start calculating (inclusive).")]
        [EvbeDex.Common.Attributes.WebMethodInput("endDate", "The date to which the query should calculate (inclusive).")]
        [EvbeDex.Common.Attributes.WebMethodInput("groupBy", "The method of grouping the resulting data.  The values for this variable can be one of:<ul><li>hourly</li><li>daily</li><li>weekly</li><li>dayofweek</li><li>monthly</li><li>quarterly</li><li>oneresult: returns a single row with a grand total</li></ul>")]
        [WebMethod(Description = "Returns information about unique, new, and return visitors to a site, grouped by a specific time period.  This allows you to retrieve activity by day, month, etc.  This function can be called by the system administrator or a site user.")]
        public VisitsItemResult GetVisitsForSite(string authUserName, string authPassword, int siteId, DateTime startDate, DateTime endDate, string groupBy)
        {
            if (!VerifyCredentials(authUserName, authPassword, siteId, true, true))
                return new VisitsItemResult { Result = false, ResultCode = -403, Message = "Not Authenticated" };

            var site = ConfigSite.GetOneNoException(siteId);
            if (site == null)
                return new VisitsItemResult { Result = false, ResultCode = -1, Message = String.Format("Failed to retrieve the site with id {0}", siteId) };

            try
            {
                QueryGroupOptions group = ServiceCommunication.ParseGroupOption(groupBy);

                List<QueryResultRow> rows = ServiceCommunication.RunQueryAndWait(site.ServerID, "/Visitors/ReturnVisitRatio", 
                    new QueryFunctionInputs { DateStart = startDate, DateStop = endDate, Async = false, GroupBy = group, SiteID = siteId }).TableData;

                // The row and struct names differ, so the mapping matters: ReturnVisits fills
                // ReturningVisits and Visitors fills Visits.
                VisitsItem[] results = (from dr in rows select new VisitsItem { SiteID = siteId, SiteName = site.Name, Date = dr.Date.GetValueOrDefault(), UniqueVisits = dr.UniqueVisits, ReturningVisits = dr.ReturnVisits, NewVisits = dr.NewVisits, Visits = dr.Visitors }).ToArray();

                return new VisitsItemResult { Result = true, ResultCode = 1, Items = results };

            }
            catch (Exception ex)
            {
                return new VisitsItemResult
                {
                    Result = false,
                    ResultCode = -1,
                    Message = "An error occurred while executing the query." + ex.Message
                };
            }
        }

        /// <summary>
        /// Returns true when the caller may read data for siteId. System credentials are tried
        /// first, then, if the flags allow it, the users configured for the site.
        /// </summary>
        private bool VerifyCredentials(string authUserName, string authPassword, int siteId, bool allowSiteAdmin, bool allowSiteUser)
        {
            // System-level credentials pass for any site, whatever the flags are.
            if (ServiceFunctions.Authenticate(authUserName, authPassword))
                return true;

            // With allowSiteAdmin false, only system credentials are accepted and the site's users
            // are never consulted.
            if (!allowSiteAdmin)
                return false;

            // Any exception raised while loading the site or its users, or while comparing them,
            // is swallowed and falls through to return false.
            try
            {
                ConfigUser[] myUsers = ConfigSite.GetOne(siteId).GetUsers();
                // With allowSiteUser true, any site user whose user name matches through
                // EqualsInvariant and whose trimmed password equals the trimmed input passes. With
                // it false, SecurityLevel must also contain "admin". For example, an input of "
                // abc " matches a stored "abc".
                if (myUsers.Where(u => (allowSiteUser ? u.Password.Trim() == authPassword.Trim() && u.UserName.EqualsInvariant(authUserName) : u.SecurityLevel.ContainsInvariant("admin") && u.Password.Trim() == authPassword.Trim() && u.UserName.EqualsInvariant(authUserName))).Any())
                    return true;
            }
            catch {}
            // Reached when no site user matched or an exception occurred, so a denied check and an
            // error look the same to callers.
            return false;
        }

        #region Result structs
        /// <summary>
        /// Response envelope for the ungrouped activity methods. In this class ResultCode is 1 on
        /// success, -1 for lookup or query errors and -403 for authentication failures.
        /// </summary>
        public struct ActivityResultGroup
        {
            [WebServiceDescription("Returns true if the function call was successful.")]
            public bool Result;

            [WebServiceDescription("A result code, which differs by function.")]
            public int ResultCode;

            [WebServiceDescription("A text message explaining the results of the operation, including the reason for any failures.")]
            public string Message;

            [WebServiceDescription("A list of results, as defined in the ActivityResult class.")]
            public ActivityResult[] Items;
        }

        /// <summary>
        /// Per-site totals with no date, filled either straight from query rows or from the first
        /// grouped row.
        /// </summary>
        public struct ActivityResult
        {
            [WebServiceDescription("The numerical ID of the site, as defined in RalveLia.")]
            public int SiteID;

            [WebServiceDescription("The display name for the site.")]
            public string SiteName;

            [WebServiceDescription("Hits.")]
            public long Hits;

            [WebServiceDescription("Page Views.")]
            public long Views;

            [WebServiceDescription("Visits (sessions).")]
            public long Visits;

            [WebServiceDescription("Bandwidth in bytes.")]
            public long BandwidthBytes;

            [WebServiceDescription("Raw Bandwidth in bytes (raw bandwidth ignores import filters and exclusions).")]
            public long RawBandwidthBytes;
        }

        /// <summary>
        /// Response envelope for grouped site activity, with the same Result and ResultCode rules
        /// as ActivityResultGroup.
        /// </summary>
        public struct ActivityItemResult
        {
            [WebServiceDescription("Returns true if the function call was successful.")]
            public bool Result;

            [WebServiceDescription("A result code, which differs by function.")]
            public int ResultCode;

            [WebServiceDescription("A text message explaining the results of the operation, including the reason for any failures.")]
            public string Message;

            [WebServiceDescription("A list of results, as defined in the ActivityItem class.")]
            public ActivityItem[] Items;
        }

        /// <summary>
        /// One time period of site activity. Date is DateTime.MinValue when the query row carried
        /// no date.
        /// </summary>
        public struct ActivityItem
        {
            [WebServiceDescription("The numerical ID of the site, as defined in RalveLia.")]
            public int SiteID;

            [WebServiceDescription("The display name for the site.")]
            public string SiteName;

            [WebServiceDescription("The date this record represents.")]
            public DateTime Date;

            [WebServiceDescription("Hits.")]
            public long Hits;

            [WebServiceDescription("Page Views.")]
            public long Views;

            [WebServiceDescription("Visits (sessions).")]
            public long Visits;

            [WebServiceDescription("Bandwidth in bytes.")]
            public long BandwidthBytes;

            [WebServiceDescription("Raw Bandwidth in bytes (raw bandwidth ignores import filters and exclusions).")]
            public long RawBandwidthBytes;
        }
        
        /// <summary>
        /// Response envelope for visitor statistics, with the same success and error codes as the
        /// other result structs.
        /// </summary>
        public struct VisitsItemResult
        {
            [WebServiceDescription("Returns true if the function call was successful.")]
            public bool Result;

            [WebServiceDescription("A result code, which differs by function.")]
            public int ResultCode;

            [WebServiceDescription("A text message explaining the results of the operation, including the reason for any failures.")]
            public string Message;

            [WebServiceDescription("A list of results, as defined in the VisitsItem class.")]
            public VisitsItem[] Items;
        }

        /// <summary>
        /// One time period of visitor counts for a site. Its Visits field is filled from the row's
        /// Visitors column.
        /// </summary>
        public struct VisitsItem
        {
            [WebServiceDescription("The numerical ID of the site, as defined in RalveLia.")]
            public int SiteID;

            [WebServiceDescription("The display name for the site.")]
            public string SiteName;

            [WebServiceDescription("The date this record represents.")]
            public DateTime Date;

            [WebServiceDescription("Unique Visitors.")]
            public long UniqueVisits;

            [WebServiceDescription("New Visitors.")]
            public long NewVisits;

            [WebServiceDescription("Return Visitors.")]
            public long ReturningVisits;

            [WebServiceDescription("Visits (sessions).")]
            public long Visits;
        }
        #endregion
    }
}
