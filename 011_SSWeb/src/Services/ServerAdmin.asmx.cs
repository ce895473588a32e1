using SSWeb.Services;
using System;
using System.Collections;
using System.ComponentModel;
using System.Linq;
using System.Web;
using System.Web.Services;
using EvbeDex.Common.Attributes;

namespace SSWeb.Services
{
    /// <summary>
    /// This Class is the Server Administration portion of RalveLia Web Services
    /// </summary>
    [WebService(Namespace = "http://www.vendor.example/ralvelia/ServerAdmin.asmx", Description = "This web service contains methods that retrieve and set properties of servers connected to RalveLia.  Multiple servers are only supported by RalveLia Enteprise Edition, and as a result, most of these functions will only operate under Enterprise Edition.")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [ToolboxItem(false)]
    public class ServerAdmin : WebService
    {
        /// <summary>
        /// IP validation function.
        /// </summary>
        /// <param name="ip">IP to Validate</param>
        /// <returns>True or False</returns>
        private bool IsValidIP(string ip)
        {
            bool isValid = true;
            string[] ipSplit = ip.Split('.');
            if (ipSplit.Length == 4)
            {
                foreach (string s in ipSplit)
                {
                    try
                    {
                        int posTest = Convert.ToInt32(s);
                        if (posTest > 255 || posTest < 0)
                        {
                            isValid = false;
                            break;
                        }
                    }
                    catch
                    {
                        isValid = false;
                        break;
                    }
                }
            }
            else
            {
                isValid = false;
            }
            return isValid;
        }

        /// <summary>
        /// The on return object for GetServers
        /// </summary>
        public struct ServerInfoArrayResult
        {
            /// <summary>
            /// Returns true if the function call was successful.
            /// </summary>
            [WebServiceDescription("Returns true if the function call was successful.")]
            public bool Result;

            /// <summary>
            /// A result code, which differs by function.
            /// </summary>
            [WebServiceDescription("A result code, which differs by function.")]
            public int ResultCode;

            /// <summary>
            /// A text message explaining the results of the operation, including the reason for any failures.
            /// </summary>
            [WebServiceDescription("A text message explaining the results of the operation, including the reason for any failures.")]
            public string Message;

            /// <summary>
            /// An array of information about each server, as defined in the ServerInfo class.
            /// </summary>
            [WebServiceDescription("An array of information about each server, as defined in the ServerInfo class.")]
            public ServerInfo[] Servers;
        }

        /// <summary>
        /// Server information
        /// </summary>
        public struct ServerInfo
        {
            /// <summary>
            /// The numerical ID of the server, as defined in RalveLia.
            /// </summary>
            [WebServiceDescription("The numerical ID of the server, as defined in RalveLia.")]
            public int ServerID;

            /// <summary>
            /// The IP Address of the server.
            /// </summary>
            [WebServiceDescription("The IP Address of the server.")]
            public string IP;

            /// <summary>
            /// The display name for the server.
            /// </summary>
            [WebServiceDescription("The display name for the server.")]
            public string Name;
        }

        /// <summary>
        /// A simple Object Containing only the generic result for a function.
        /// </summary>
        public struct GenericResult
        {
            /// <summary>
            /// Returns true if the function call was successful.
            /// </summary>
            [WebServiceDescription("Returns true if the function call was successful.")]
            public bool Result;

            /// <summary>
            /// A result code, which differs by function.
            /// </summary>
            [WebServiceDescription("A result code, which differs by function.")]
            public int ResultCode;

            /// <summary>
            /// A text message explaining the results of the operation, including the reason for any failures.
            /// </summary>
            [WebServiceDescription("A text message explaining the results of the operation, including the reason for any failures.")]
            public string Message;
        }

        /// <summary>
        /// Global Defaults Result object
        /// </summary>
        public struct GlobalDefaultsResult
        {
            /// <summary>
            /// Returns true if the function call was successful.
            /// </summary>
            [WebServiceDescription("Returns true if the function call was successful.")]
            public bool Result;

            /// <summary>
            /// A result code, which differs by function.
            /// </summary>
            [WebServiceDescription("A result code, which differs by function.")]
            public int ResultCode;

            /// <summary>
            /// A text message explaining the results of the operation, including the reason for any failures.
            /// </summary>
            [WebServiceDescription("A text message explaining the results of the operation, including the reason for any failures.")]
            public string Message;

            /// <summary>
            /// This variable is unused
            /// </summary>
            [WebServiceDescription("This variable is unused")]
            public string RalveLiaAdmin;

            /// <summary>
            /// This variable is unused
            /// </summary>
            [WebServiceDescription("This variable is unused")]
            public string RalveLiaPassword;

            /// <summary>
            /// This variable is now unused.
            /// </summary>
            [WebServiceDescription("This variable is now unused.")]
            public int DefaultMaxMonthsHistory;

            /// <summary>
            /// This variable is now unused.
            /// </summary>
            [WebServiceDescription("This variable is now unused.")]
            public int DefaultMaxSpaceMegs;

            /// <summary>
            /// The default SMTP server for sites.
            /// </summary>
            [WebServiceDescription("The default SMTP server for sites.")]
            public string DefaultSMTPServer;

            /// <summary>
            /// The maximum number of items that can be added to each custom report.
            /// </summary>
            [WebServiceDescription("The maximum number of items that can be added to each custom report.")]
            public int DefaultCustomReportItemLimit;

            /// <summary>
            /// This variable is now unused.
            /// </summary>
            [WebServiceDescription("This variable is now unused.")]
            public int DefaultStandardReportDayRange;

            /// <summary>
            /// The maximum number of days that a custom report item can report on.
            /// </summary>
            [WebServiceDescription("The maximum number of days that a custom report item can report on.")]
            public int DefaultCustomReportDayRange;

            /// <summary>
            /// The default from address for emails.
            /// </summary>
            [WebServiceDescription("The default from address for emails.")]
            public string FromEmailAddress;

            /// <summary>
            /// An array of strings with Extensions that signify pages.
            /// </summary>
            [WebServiceDescription("An array of strings with Extensions that signify pages.")]
            public ArrayList PageExtensions;

            /// <summary>
            /// An array of strings with Extensions that signify dynamic pages.
            /// </summary>
            [WebServiceDescription("An array of strings with Extensions that signify dynamic pages.")]
            public ArrayList DynamicPageExtensions;

            /// <summary>
            /// An array of strings with Extensions that signify downloads.
            /// </summary>
            [WebServiceDescription("An array of strings with Extensions that signify downloads.")]
            public ArrayList DownloadExtensions;

            /// <summary>
            /// An array of strings with Extensions that signify documents.
            /// </summary>
            [WebServiceDescription("An array of strings with Extensions that signify documents.")]
            public ArrayList DocumentExtensions;

            /// <summary>
            /// This variable is unused
            /// </summary>
            [WebServiceDescription("This variable is unused")]
            public ArrayList HackAttemptExtensions;

            /// <summary>
            /// An array of strings with Extensions that signify images.
            /// </summary>
            [WebServiceDescription("An array of strings with Extensions that signify images.")]
            public ArrayList ImageExtensions;

            /// <summary>
            /// This variable is unused
            /// </summary>
            [WebServiceDescription("This variable is unused")]
            public int StandardFontSize;

            /// <summary>
            /// The default number of days to keep original log files before auto-deleting them.  A value of 0 means never auto-delete.
            /// </summary>
            [WebServiceDescription("The default number of days to keep original log files before auto-deleting them.  A value of 0 means never auto-delete.")]
            public int DefaultLogFileDays;

            /// <summary>
            /// The default number of months to keep SmarterLog files before auto-deleting them.  A value of 0 means never auto-delete.
            /// </summary>
            [WebServiceDescription("The default number of months to keep SmarterLog files before auto-deleting them.  A value of 0 means never auto-delete.")]
            public int DefaultSmarterLogFileMonths;

            /// <summary>
            /// The default maximum number of IP Addresses to run through DNS resolution for each report run.
            /// </summary>
            [WebServiceDescription("The default maximum number of IP Addresses to run through DNS resolution for each report run.")]
            public int DefaultNumberOfIPToResolve;

            /// <summary>
            /// The default maximum time allowed to resolve IP Addresses through DNS (in milliseconds).
            /// </summary>
            [WebServiceDescription("The default maximum time allowed to resolve IP Addresses through DNS (in milliseconds).")]
            public int DefaultNumberOfMiliSecondsToTryResolveIP;

            /// <summary>
            /// The number of DNS Resolutions that can occur simultaneously.
            /// </summary>
            [WebServiceDescription("The number of DNS Resolutions that can occur simultaneously.")]
            public int MaxThreadsToResolveAtOnce;

            /// <summary>
            /// This variable is now unused.
            /// </summary>
            [WebServiceDescription("This variable is now unused.")]
            public int DefaultLengthToKeepDNSCache;

            /// <summary>
            /// The number of milliseconds that will be waited between each email report.
            /// </summary>
            [WebServiceDescription("The number of milliseconds that will be waited between each email report.")]
            public int EmailReportsSleepTime;

            /// <summary>
            /// The interval, in hours, in which email reports should be processed.
            /// </summary>
            [WebServiceDescription("The interval, in hours, in which email reports should be processed.")]
            public int EmailReportsSendInterval;

            /// <summary>
            /// This variable is true if emails should be sent to the administrator on errors.
            /// </summary>
            [WebServiceDescription("This variable is true if emails should be sent to the administrator on errors.")]
            public bool EmailReportsSendErrorEmails;

            /// <summary>
            /// This variable is now unused.
            /// </summary>
            [WebServiceDescription("This variable is now unused.")]
            public bool EmailReportsSendOverTimeEmail;

            /// <summary>
            /// This variable is now unused.
            /// </summary>
            [WebServiceDescription("This variable is now unused.")]
            public string EmailReportsTotalTimeToProcess;

            /// <summary>
            /// The number of email reporting threads that run concurrently.
            /// </summary>
            [WebServiceDescription("The number of email reporting threads that run concurrently.")]
            public int EmailReportsThreadsToRunAtOnce;

            /// <summary>
            /// Maximum number of rows that can be returned for a report item in email reports.
            /// </summary>
            [WebServiceDescription("Maximum number of rows that can be returned for a report item in email reports.")]
            public int EmailReportsMaxRowsToReturn;

            /// <summary>
            /// The email address that will receive notifications of system problems.
            /// </summary>
            [WebServiceDescription("The email address that will receive notifications of system problems.")]
            public string ProblemEmailAddress;

            /// <summary>
            /// The SMTP server used to send problem notification emails.
            /// </summary>
            [WebServiceDescription("The SMTP server used to send problem notification emails.")]
            public string ProblemSMTPServer;

            /// <summary>
            /// A comma-separated list of options that show up in the 'rows' dropdown in reports.
            /// </summary>
            [WebServiceDescription("A comma-separated list of options that show up in the 'rows' dropdown in reports.")]
            public string RowOptionsList;

            /// <summary>
            /// The license key activated on this RalveLia installation.
            /// </summary>
            [WebServiceDescription("The license key activated on this RalveLia installation.")]
            public string LicenseKey;

            /// <summary>
            /// The encrypted activation string for this installation.
            /// </summary>
            [WebServiceDescription("The encrypted activation string for this installation.")]
            public string ActivationKey;
        }

        /// <summary>
        /// A object containing the seo engines along with the generic result.
        /// </summary>
        public struct SeoEnginesResult
        {
            /// <summary>
            /// Returns true if the function call was successful.
            /// </summary>
            [WebServiceDescription("Returns true if the function call was successful.")]
            public bool Result;

            /// <summary>
            /// A result code, which differs by function.
            /// </summary>
            [WebServiceDescription("A result code, which differs by function.")]
            public int ResultCode;

            /// <summary>
            /// A text message explaining the results of the operation, including the reason for any failures.
            /// </summary>
            [WebServiceDescription("A text message explaining the results of the operation, including the reason for any failures.")]
            public string Message;

            /// <summary>
            /// An array of information about each seo definition.
            /// </summary>
            [WebServiceDescription("An array of information about each seo definition.")]
            public RalveLia.Config.SEO.SeoSearchEngine[] SeoSearchEngines;
        }

        /// <summary>
        /// Returns a list of all servers configured in RalveLia.
        /// </summary>
        /// <returns>GetServers result with valid ServerInfo objects on success, and a result code of -403 when authentication fails</returns>
        [WebMethod(Description = "Returns all servers associated with this instance of RalveLia.")]
        [WebMethodInput("authUserName", "")]
        [WebMethodInput("authPassword", "")]
        public ServerInfoArrayResult GetServers(string authUserName, string authPassword)
        {
            ServerInfoArrayResult result = new ServerInfoArrayResult();
            RalveLia.Config.ConfigServer[] servers;

            try
            {
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (System.Exception Exception)
            {
                result.Result = false;
                result.ResultCode = -403;
                result.Message = Exception.Message;
                return result;
            }

            servers = RalveLia.Config.ConfigServer.GetAll();
            result.Servers = servers.Select(server => new ServerInfo { IP = server.IP, Name = server.Name, ServerID = server.ID }).ToArray();
            result.Result = true;
            result.ResultCode = 1;
            result.Message = string.Empty;
            return result;
        }

        /// <summary>
        /// Returns the global defaults, as configured in the application
        /// </summary>
        /// <returns>GlobalDefaultsResult with valid defaults setting on success, and a result code of -403 when authentication fails</returns>
        [WebMethod(Description = "Returns the global settings for RalveLia, as configured in the application.")]
        [WebMethodInput("authUserName", "")]
        [WebMethodInput("authPassword", "")]
        public GlobalDefaultsResult GetGlobalDefaults(string authUserName, string authPassword)
        {
            RalveLia.Config.ConfigSettings settings = RalveLia.Config.AppConfigFile.Settings;

            GlobalDefaultsResult result = new GlobalDefaultsResult();

            try
            {
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (Exception Exception)
            {
                result.Result = false;
                result.ResultCode = -403;
                result.Message = Exception.Message;
                return result;
            }


            result.Result = true;
            result.ResultCode = 1;
            result.Message = string.Empty;

            result.ActivationKey = settings.ActivationKey;
            result.DefaultCustomReportDayRange = settings.DefaultCustomReportDayRange;
            result.DefaultCustomReportItemLimit = settings.DefaultCustomReportItemLimit;
            result.DefaultLengthToKeepDNSCache = settings.DefaultLengthToKeepDNSCache;
            result.DefaultLogFileDays = settings.DefaultLogFileDays;
            result.DefaultMaxMonthsHistory = settings.DefaultMaxMonthsHistory;
            result.DefaultMaxSpaceMegs = settings.DefaultMaxSpaceMegs;
            result.DefaultNumberOfIPToResolve = settings.DefaultNumberOfIPToResolve;
            result.DefaultNumberOfMiliSecondsToTryResolveIP = settings.DefaultNumberOfMiliSecondsToTryResolveIP;
            result.DefaultSmarterLogFileMonths = settings.DefaultSmarterLogFileMonths;
            result.DefaultSMTPServer = settings.DefaultSMTPServer;
            result.DefaultStandardReportDayRange = settings.DefaultStandardReportDayRange;
            result.DocumentExtensions = new ArrayList(settings.DocumentExtensions);
            result.DownloadExtensions = new ArrayList(settings.DownloadExtensions);
            result.DynamicPageExtensions = new ArrayList(settings.DynamicPageExtensions);
            result.EmailReportsSendErrorEmails = settings.EmailReportsSendErrorEmails;
            result.EmailReportsSendInterval = settings.EmailReportsSendInterval;
            result.EmailReportsSleepTime = settings.EmailReportsSleepTime;
            result.EmailReportsThreadsToRunAtOnce = settings.EmailReportsThreadsToRunAtOnce;
            result.EmailReportsTotalTimeToProcess = settings.EmailReportsTotalTimeToProcess.ToString();
            result.ProblemEmailAddress = settings.ProblemEmailAddress;
            result.FromEmailAddress = settings.FromEmailAddress;
            result.HackAttemptExtensions = new ArrayList(settings.HackAttemptExtensions);
            result.ImageExtensions = new ArrayList(settings.ImageExtensions);
            result.LicenseKey = settings.LicenseKey;
            result.MaxThreadsToResolveAtOnce = settings.MaxThreadsToResolveAtOnce;
            result.PageExtensions = new ArrayList(settings.PageExtensions);
            result.ProblemEmailAddress = settings.ProblemEmailAddress;
            result.ProblemSMTPServer = settings.DefaultSMTPServer;
            result.RowOptionsList = settings.RowOptionsList;
            result.RalveLiaAdmin = settings.RalveLiaAdmin;
            result.RalveLiaPassword = settings.RalveLiaPassword.Trim();
            result.StandardFontSize = settings.StandardFontSize;


            return result;
        }

        /// <summary>
        /// Attempts to ping a server.  If the server is not currently configured in RalveLia, this function will detect that and return appropriately.
        /// </summary>
        /// <param name="ServerID">The ID of the server to ping, as defined in the RalveLia interface or in a call to GetServers.</param>
        /// <param name="authUserName">Authentication username for administration of RalveLia through a webservice</param>
        /// <param name="authPassword">Authentication password for administration of RalveLia through a webservice</param>
        /// <returns>GenericResult with valid result code on success, and a result code of negative one on failure</returns>
        [WebMethod(Description = "Checks to ensure that a server configured in RalveLia can be reached by the primary server.")]
        [WebMethodInput("authUserName", "")]
        [WebMethodInput("authPassword", "")]
        [WebMethodInput("ServerID", "The ID of the server, as found in the Manage Servers list within the application, or from the call to GetServers.")]
        public GenericResult PingServer(string authUserName, string authPassword, int ServerID)
        {
            GenericResult result = new GenericResult();
            try
            {
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (System.Exception Exception)
            {
                result.Result = false;
                result.ResultCode = -403;
                result.Message = Exception.Message;
                return result;
            }

            try
            {
                if (!HelperClasses.ServiceCheck.IsServerActive(ServerID))
                {
                    result.Result = false;
                    result.ResultCode = -2;
                    result.Message = "The server did not respond in a timely manner.";
                    return result;
                }
                result.Result = true;
                result.ResultCode = 1;
                result.Message = string.Empty;
                return result;
            }
            catch (System.Exception ex)
            {
                result.Result = false;
                result.ResultCode = -1;
                result.Message = "An error occurred while pinging the server. " + ex.Message;
                return result;
            }
        }

        /// <summary>
        /// Adds a new server to RalveLia
        /// </summary>
        /// <param name="ServerID">The new ID of the server.  This number must be unique from other configured servers.</param>
        /// <param name="ServerIP">The IP Address of the remote server.</param>
        /// <param name="ServerName">The display name of the server.</param>
        /// <param name="authUserName">Authentication username for administration of RalveLia through a webservice</param>
        /// <param name="authPassword">Authentication password for administration of RalveLia through a webservice</param>
        /// <exception cref="Exception">Returns an exception when an unknown error occurs</exception>
        /// <returns>GenericResult with valid result code on success, and a result code of negative one on failure</returns>
        [WebMethod(Description = "Adds a server to RalveLia.  Note that the remove RalveLia service must be installed on that server already.  This function only functions properly when RalveLia is licensed as Enterprise Edition.")]
        [WebMethodInput("authUserName", "")]
        [WebMethodInput("authPassword", "")]
        [WebMethodInput("ServerID", "The new ID of the server.  This number must be unique from other configured servers.")]
        [WebMethodInput("ServerIP", "The IP Address of the remote server.")]
        [WebMethodInput("ServerName", "The display name of the server.")]
        public GenericResult AddServer(string authUserName, string authPassword, int ServerID, string ServerIP, string ServerName)
        {
            GenericResult result = new GenericResult();

            RalveLia.Config.ConfigServer serverConfig = new RalveLia.Config.ConfigServer();

            try
            {
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (System.Exception Exception)
            {
                result.Result = false;
                result.ResultCode = -403;
                result.Message = Exception.Message;
                return result;
            }

            if (!RalveLia.Config.ConfigServer.ServerIDExists(ServerID))
            {
                if (!RalveLia.Config.ConfigServer.ServerIPExists(ServerIP))
                {
                    try
                    {
                        if (ServerName.IndexOf(" ", System.StringComparison.Ordinal) > -1)
                        {
                            result.Result = false;
                            result.ResultCode = -1;
                            result.Message = "The servers name cannot contain spaces.";
                            return result;
                        }
                        serverConfig.Name = ServerName;

                        if (!IsValidIP(ServerIP))
                        {
                            result.Result = false;
                            result.ResultCode = -2;
                            result.Message = "The IP was invalid, please enter a valid IP Address.";
                            return result;
                        }
                        serverConfig.IP = ServerIP;

                        try
                        {
                            Convert.ToInt32(ServerID);
                            serverConfig.ID = ServerID;
                        }
                        catch
                        {
                            result.Result = false;
                            result.ResultCode = -3;
                            result.Message = "The server ID must be an int.";
                            return result;
                        }

                        serverConfig.Save();

                        result.Result = true;
                        result.ResultCode = 1;
                        result.Message = string.Empty;
                        return result;
                    }
                    catch (System.Exception ex)
                    {
                        result.Result = false;
                        result.ResultCode = -4;
                        result.Message = "An error occurred while saving the new server. " + ex.Message;
                        return result;
                    }
                }
                else
                {
                    result.Result = false;
                    result.ResultCode = -5;
                    result.Message = "Server IP already exists on MRS";
                    return result;
                }
            }
            else
            {
                result.Result = false;
                result.ResultCode = -6;
                result.Message = "Server ID already exists on MRS";
                return result;
            }
        }

        /// <summary>
        /// Delete a server
        /// </summary>
        /// <param name="ServerID">The ID of the server to remove, as defined in the RalveLia interface or in a call to GetServers.</param>
        /// <param name="authUserName">Authentication username for administration of RalveLia through a webservice</param>
        /// <param name="authPassword">Authentication password for administration of RalveLia through a webservice</param>
        /// <returns>GenericResult with valid result code on success, and a result code of negative one on failure</returns>
        [WebMethod(Description = "Deletes a server from RalveLia.  Note that this function will fail if there are any sites assigned to the server, as they must first be removed through the corresponding function in the SiteAdmin web service.")]
        [WebMethodInput("authUserName", "")]
        [WebMethodInput("authPassword", "")]
        [WebMethodInput("ServerID", "The ID of the server to remove, as defined in the RalveLia interface or in a call to GetServers.")]
        public GenericResult DeleteServer(string authUserName, string authPassword, int ServerID)
        {
            GenericResult result = new GenericResult();
            try
            {
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (System.Exception Exception)
            {
                result.Result = false;
                result.ResultCode = -403;
                result.Message = Exception.Message;
                return result;
            }
            try
            {
                RalveLia.Config.ConfigServer.Delete(ServerID);
                result.Result = true;
                result.ResultCode = 1;
                result.Message = string.Empty;
                return result;
            }
            catch (System.Exception ex)
            {
                result.Result = false;
                result.ResultCode = -1;
                result.Message = "An error occurred while deleting the server. " + ex.Message;
                return result;
            }
        }

        /// <summary>
        /// Update a server's name or IP Address.
        /// </summary>
        /// <param name="ServerID">The ID of the server to change, as defined in the RalveLia interface or in a call to GetServers.</param>
        /// <param name="ServerIP">The new IP Address of the remote server.</param>
        /// <param name="ServerName">The new display name of the server.</param>
        /// <param name="authUserName">Authentication username for administration of RalveLia through a webservice</param>
        /// <param name="authPassword">Authentication password for administration of RalveLia through a webservice</param>
        /// <returns>GenericResult with valid result code on success, and a result code of negative one on failure</returns>
        [WebMethod(Description = "Updates the Name or IP Address of an already existing server in RalveLia.")]
        [WebMethodInput("authUserName", "")]
        [WebMethodInput("authPassword", "")]
        [WebMethodInput("ServerID", "The ID of the server to change, as defined in the RalveLia interface or in a call to GetServers.")]
        [WebMethodInput("ServerIP", "The new IP Address of the remote server.")]
        [WebMethodInput("ServerName", "The new display name of the server.")]
        public GenericResult UpdateServer(string authUserName, string authPassword, int ServerID, string ServerIP, string ServerName)
        {
            GenericResult result = new GenericResult();
            try
            {
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (System.Exception Exception)
            {
                result.Result = false;
                result.ResultCode = -403;
                result.Message = Exception.Message;
                return result;
            }

            try
            {
                RalveLia.Config.ConfigServer configServer = RalveLia.Config.ConfigServer.GetOne(ServerID);
                if (ServerName.IndexOf(" ", System.StringComparison.Ordinal) > -1)
                {
                    result.Result = false;
                    result.ResultCode = -1;
                    result.Message = "The servers name cannot contain spaces.";
                    return result;
                }
                if (!IsValidIP(ServerIP))
                {
                    result.Result = false;
                    result.ResultCode = -2;
                    result.Message = "The IP was invalid, please enter a valid IP Address.";
                    return result;
                }
                if (ServerIP != configServer.IP && RalveLia.Config.ConfigServer.ServerIPExists(ServerIP))
                {
                    result.Result = false;
                    result.ResultCode = -5;
                    result.Message = "Server IP already exists on MRS";
                    return result;
                }
                configServer.IP = ServerIP;
                configServer.Name = ServerName;
                configServer.Save();
                result.Result = true;
                result.ResultCode = 1;
                result.Message = string.Empty;
                return result;
            }
            catch (System.Exception ex)
            {
                result.Result = false;
                result.ResultCode = -1;
                result.Message = "An error occurred while saving the server. " + ex.Message;
                return result;
            }
        }

        /// <summary>
        /// Runs an SEO check against a search engine on a server.
        /// </summary>
        /// <param name="ServerID">The ID of the server to run the SEO check on.</param>
        /// <param name="SearchEngineID">The ID of the search engine to check.</param>
        /// <param name="authUserName">Authentication username for administration of RalveLia through a webservice</param>
        /// <param name="authPassword">Authentication password for administration of RalveLia through a webservice</param>
        /// <returns>SeoCheckResult from the server on success, and a result code of negative one on failure</returns>
        [WebMethod(Description = "Updates the Name or IP Address of an already existing server in RalveLia.")]
        [WebMethodInput("authUserName", "")]
        [WebMethodInput("authPassword", "")]
        [WebMethodInput("ServerID", "The ID of the server to run the SEO check on.")]
        [WebMethodInput("SearchEngineID", "The ID of the search engine to check.")]
        public RalveLia.Config.SEO.SeoCheckResult CheckSeo(string authUserName, string authPassword, int ServerID, int SearchEngineID)
        {
            RalveLia.Config.SEO.SeoCheckResult result = new RalveLia.Config.SEO.SeoCheckResult();
            try
            {
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (System.Exception Exception)
            {
                result.Result = false;
                result.ResultCode = -403;
                result.Message = Exception.Message;
                return result;
            }

            try
            {
                result = HelperClasses.ServiceCommunication.CheckSeo(ServerID, SearchEngineID);
                return result;
            }
            catch (System.Exception ex)
            {
                result.Result = false;
                result.ResultCode = -1;
                result.Message = "An error occurred while checking seo. " + ex.Message;
                return result;
            }
        }

        /// <summary>
        /// Returns the SEO search engines that are used to analyze SEO.
        /// </summary>
        /// <param name="ServerID">The ID of the server to run the SEO check on.</param>
        /// <param name="authUserName">Authentication username for administration of RalveLia through a webservice</param>
        /// <param name="authPassword">Authentication password for administration of RalveLia through a webservice</param>
        /// <returns>SeoEnginesResult with a valid SeoSearchEngines object on success, and a result code of negative one on failure</returns>
        [WebMethod(Description = "Get SEO Search Engines that are used by RalveLia to analyze SEO")]
        [WebMethodInput("authUserName", "")]
        [WebMethodInput("authPassword", "")]
        [WebMethodInput("ServerID", "The ID of the server to run the SEO check on.")]
        public SeoEnginesResult GetSeoSearchDefinitions(string authUserName, string authPassword, int ServerID)
        {
            SeoEnginesResult result = new SeoEnginesResult();
            try
            {
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (System.Exception Exception)
            {
                result.Result = false;
                result.ResultCode = -403;
                result.Message = Exception.Message;
                return result;
            }

            try
            {
                result.SeoSearchEngines = HelperClasses.ServiceCommunication.GetSeoSearchEngines(ServerID);
                result.Message = "Success Retrieving Search Engines";
                result.Result = true;
                result.ResultCode = 1;
                return result;
            }
            catch (System.Exception ex)
            {
                result.Result = false;
                result.ResultCode = -1;
                result.Message = "An error occurred while retrieving search engines. " + ex.Message;
                return result;
            }
        }

    }
}
