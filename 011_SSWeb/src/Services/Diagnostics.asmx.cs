/*
 * Serves a SOAP web method that reports what each site on one server is doing right now.
 * GetSiteStatusForServer checks the caller's credentials first and passes only authenticated calls
 * to GetSiteStatusFromQuery. That method looks up the server's configuration, confirms it is
 * online, and asks the server's remote operations object for the current action of each site. Each
 * action becomes a SiteStatusResult with readable text from the global resources. ResultCode is
 * -403 for failed authentication, -1 for an offline server or any exception, and 1 for success.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.Services;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.Remoting.POCO;
using RalveLia.Config.Remoting.Interfaces;
using EvbeDex.Common;
using EvbeDex.Common.Attributes;
using EvbeDex.Common.IO.Logging;
using EvbeDex.Web;
using SSWeb.HelperClasses;

namespace SSWeb.Services
{
    /// <summary>
    /// Diagnostics API
    /// </summary>
    [WebService(Namespace = "http://www.stats-vendor.example/ralvelia/Diagnostics.asmx", Description = "This web service contains methods that check the status of sites.")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [ToolboxItem(false)]
    public class Diagnostics : WebService
    {
        #region Site Status methods

        /// <summary>
        /// Returns a list of the current status' on all sites on the server
        /// </summary>
        [WebMethod(Description = "Returns current status for all sites on a server.")]
        [WebMethodInput("authUserName", "")]
        [WebMethodInput("authPassword", "")]
        [WebMethodInput("ServerID", "The numerical ID of the server to check, as defined in RalveLia.  On Professional and Free Editions, 1 should be passed.")]
        public SiteStatusResultGroup GetSiteStatusForServer(string authUserName, string authPassword, int ServerID)
        {
            SiteStatusResultGroup result;
            // The default struct has every field zero or null, so on the authentication failure
            // path Items stays null.
            result = default(SiteStatusResultGroup);
            try
            {
                //check for authentication
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (Exception ex)
            {
                // ResultCode -403 lets clients tell a credential failure apart from the -1 codes
                // that GetSiteStatusFromQuery returns.
                result.Result = false;
                result.ResultCode = -403;
                result.Message = ex.Message;
                return result;

            }
            // This line is reached only when AuthenticateWithException returns without throwing.
            return GetSiteStatusFromQuery(ServerID);
        }

        #endregion

        #region Support functions

        /// <summary>
        /// Builds the status group for one server, turning every failure into Result false with
        /// code -1 rather than letting it reach the SOAP caller.
        /// </summary>
        private SiteStatusResultGroup GetSiteStatusFromQuery(int ServerID)
        {
            SiteStatusResultGroup result;
            result = default(SiteStatusResultGroup);
            var statuses = new List<SiteStatusResult>();
            try
            {
                ConfigServer server = ConfigServer.GetOne(ServerID);
                // An inactive server returns before any remote call. Items is still null and the
                // message ends with the shared offline text.
                if (!ServiceCheck.IsServerActive(server.ID))
                {
                    result.Message = "An error occurred while getting the information. " + GlobalStrings.ServerNotOnline;
                    result.Result = false;
                    result.ResultCode = - 1;
                    return result;
                }
                // Gets the remote operations object for the server's IP, which the next call
                // queries for current actions.
                IServiceOperations pcs = QueryHelperFunctions.GetServerOperationsObject(server.IP, -1);
                List<ServiceCurrentActionInfo> actionInfos;
                // The using block scopes the tracker to the single remote call that fetches the
                // action list.
                using (new RemotingTracker("GetSiteStatusFromQuery"))
                    actionInfos = pcs.GetCurrentActionInfo();
                foreach (ServiceCurrentActionInfo actionInfo in actionInfos)
                {
                    SiteStatusResult status;
                    status = default(SiteStatusResult);
                    status.SiteID = actionInfo.SiteID;
                    status.StatusCode = actionInfo.CurrentAction;
                    status.StatusObject = actionInfo.CurrentActionData;
                    // A null or empty action code means the site is doing nothing. Both
                    // StatusMessage and StatusCode are set to "Idle" so clients never receive an
                    // empty code.
                    if (string.IsNullOrEmpty(status.StatusCode))
                    {
                        status.StatusMessage = "Idle";
                        status.StatusCode = "Idle";
                    }
                    else
                    {
                        // The resource key is "@SiteStatus_" plus the code, so a code X looks up
                        // "@SiteStatus_X". Any {0} in that text is replaced with the current item
                        // from StatusObject.
                        status.StatusMessage = string.Format(ResourceManager.GetGlobalResourceString("@SiteStatus_" + status.StatusCode), status.StatusObject);
                    }
                    status.Errors = actionInfo.Errors;
                    statuses.Add(status);
                }
                // When the server reports no actions, Items is an empty array rather than null and
                // the call still succeeds.
                result.Items = statuses.ToArray();
                result.Message = string.Empty;
                result.Result = true;
                result.ResultCode = 1;
                return result;
            }
            catch (Exception ex)
            {
                // Any exception lands here, for example from the server lookup, the remote call,
                // or a format string that does not match StatusObject. The statuses gathered so
                // far are dropped and Items stays null.
                result.Message = "An error occurred while getting the information. " + ex.Message;
                result.Result = false;
                result.ResultCode = -1;
                return result;
            }
        }
        #endregion

        #region Classes

        /// <summary>
        /// Represents a site's status result.
        /// </summary>
        public struct SiteStatusResult
        {
            [WebServiceDescription("The numerical ID of the site.")]
            public int SiteID;

            [WebServiceDescription("The current action being performed by the site, in long, human readable form.")]
            public string StatusMessage;

            [WebServiceDescription("The current action being performed by the site, in short form.")]
            public string StatusCode;

            [WebServiceDescription("The item or file currently being operated on.")]
            public string StatusObject;

            /// <summary>
            /// This field is copied unchanged from the remote action info.
            /// </summary>
            [WebServiceDescription("Indicates any errors that are present on the site.  If this field is empty, there are no errors.")]
            public string Errors;
        }

        /// <summary>
        /// Represents a collection of site status results.
        /// </summary>
        public struct SiteStatusResultGroup
        {
            [WebServiceDescription("Returns true if the function call was successful.")]
            public bool Result;

            [WebServiceDescription("A result code, which differs by function.")]
            public int ResultCode;

            [WebServiceDescription("A text message explaining the results of the operation, including the reason for any failures.")]
            public string Message;

            /// <summary>
            /// Items is null on every failure path and an array, possibly empty, on success.
            /// </summary>
            [WebServiceDescription("The individual result items, as detailed in the SiteStatusResult class.")]
            public SiteStatusResult[] Items;
        }
        #endregion
    }
}
