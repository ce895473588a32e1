using RalveLia.Config.ConfigFiles;
using RalveLia.Config.Remoting.Interfaces;
using SSWeb.HelperClasses;
using SSWeb.HelperClasses.Licensing;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading;
using System.Web.Services;

namespace SSWeb.Services
{
    /// <summary>
    /// An ASMX service class is instantiated for each request, so the only state shared across
    /// members is the validSiteSettingsKeys array. Result codes follow one pattern: 1 for success,
    /// -403 when authentication throws, and method-specific negative values otherwise. A client
    /// therefore has to read ResultCode together with the method it called.
    /// </summary>
    [WebService(Namespace = "http://www.vendor.example/ralvelia/SiteAdmin.asmx", Description = "This web service contains methods that add, update, and remove sites from a RalveLia configuration.")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [ToolboxItem(false)]
    public class SiteAdmin : WebService
    {
        /// <summary>
        /// Result shape for operations that return no data. On success Result is true and
        /// ResultCode is 1. On failure Result is false, ResultCode is negative, and Message holds
        /// the text of the failed check or exception. SetFTPLogDetails, SetLogLocationDetails and
        /// SetLocalLogDetails declare this struct without new and rely on every path setting all
        /// three fields. A field added here must be assigned on each of those paths, or those
        /// methods stop compiling under the definite-assignment rule.
        /// </summary>
        public struct GenericResult
        {
            [EvbeDex.Common.Attributes.WebServiceDescription("Returns true if the function call was successful.")]
            public bool Result;//Result of invoke command
            /// <summary>
            /// -403 means authentication failed in every method. Other negative values are reused
            /// with different meanings: in the add helpers, for example, -2 is an empty site name
            /// during validation but a failed settings save later on.
            /// </summary>
            [EvbeDex.Common.Attributes.WebServiceDescription("A result code, which differs by function.")]
            public int ResultCode;
            [EvbeDex.Common.Attributes.WebServiceDescription("A text message explaining the results of the operation, including the reason for any failures.")]
            public string Message;
        }

        /// <summary>
        /// Flat site description used by GetSiteStatus and by the obsolete readers. It holds only
        /// one log location, so the readers copy the first entry of the site's LogLocations into
        /// LogDirectory, LogWildcard and LogDaysBeforeDelete. GetSite fills a SiteInfo declared
        /// without new, so any field added here must also be assigned there before the struct is
        /// copied.
        /// </summary>
        public struct SiteInfo
        {
            [EvbeDex.Common.Attributes.WebServiceDescription("The numerical ID of the server on which the site resides, as defined in RalveLia.")]
            public int ServerID;
            [EvbeDex.Common.Attributes.WebServiceDescription("The numerical ID that identifies this site within RalveLia.")]
            public int SiteID;
            [EvbeDex.Common.Attributes.WebServiceDescription("The display name for the site.  Typically, this will be in the format 'example.com'.")]
            public string DomainName;
            [EvbeDex.Common.Attributes.WebServiceDescription("The directory in which original log files reside.")]
            public string LogDirectory;
            [EvbeDex.Common.Attributes.WebServiceDescription("The format of the log files for the site.  The value can be one of the following: <ul><li>ApacheCLF</li><li>ApacheNCSAEx</li><li>CLF</li><li>IIS</li><li>IPlanetCLF</li><li>NCSA</li><li>W3Cex</li></ul>")]
            public string LogFormat;
            [EvbeDex.Common.Attributes.WebServiceDescription("The wildcard of log files that will be searched for on the FTP server.  This should be in the format '*.log' or something similar.")]
            public string LogWildcard;
            [EvbeDex.Common.Attributes.WebServiceDescription("The number of days old original log files should be before RalveLia attempts to delete them automatically.  0 indicates logs will never be auto-deleted.")]
            public int LogDaysBeforeDelete;
            [EvbeDex.Common.Attributes.WebServiceDescription("The folder that is used to store the RalveLia data files for the site.  Typically, this is 'C:\\SmarterLogs\\'.")]
            public string SmarterLogDirectory;
            [EvbeDex.Common.Attributes.WebServiceDescription("The number of months to store RalveLia data for the site before auto-deleting it.   0 indicates data will never be auto-deleted.")]
            public int SmarterLogMonthsBeforeDelete;
            [EvbeDex.Common.Attributes.WebServiceDescription("The file path that is used for exporting log files.  This path should be accessible through the file system and also through a website URL.")]
            public string ExportPath;
            [EvbeDex.Common.Attributes.WebServiceDescription("The web site URL that corresponds to the ExportPath value.")]
            public string ExportPathURL;
            [EvbeDex.Common.Attributes.WebServiceDescription("The numerical index of a timezone for the site.  Possible values for this can be found by opening the registry key 'HKLM\\SOFTWARE\\Microsoft\\Windows NT\\CurrentVersion\\Time Zones' and referring to the Index value for the time zones.  -1 indicates to use the default time zone for the server.")]
            public int TimeZoneIndex;
            [EvbeDex.Common.Attributes.WebServiceDescription("An indicator of the current status of the site.")]
            public string SiteStatus;
            [EvbeDex.Common.Attributes.WebServiceDescription("True if FTP downloaded logs are enabled for the site.")]
            public bool ftp_Enabled;
            [EvbeDex.Common.Attributes.WebServiceDescription("The hostname or IP Address of the FTP server.")]
            public string ftp_Server;
            [EvbeDex.Common.Attributes.WebServiceDescription("The port number to use to connect to the FTP server.")]
            public int ftp_port;
            [EvbeDex.Common.Attributes.WebServiceDescription("The username to be used to login to the FTP server.")]
            public string ftp_Username;
            [EvbeDex.Common.Attributes.WebServiceDescription("The password to be used to login to the FTP server.")]
            public string ftp_Password;
            [EvbeDex.Common.Attributes.WebServiceDescription("The number of hours between FTP download attempts.")]
            public int ftp_Interval;
            [EvbeDex.Common.Attributes.WebServiceDescription("The directory in which the logs are stored on the FTP server.")]
            public string ftp_Directory;
            [EvbeDex.Common.Attributes.WebServiceDescription("This setting is currently unused.")]
            public string ftp_ProxyType;
            [EvbeDex.Common.Attributes.WebServiceDescription("This setting is currently unused.")]
            public string ftp_ProxyAddress;
            [EvbeDex.Common.Attributes.WebServiceDescription("This setting is currently unused.")]
            public int ftp_ProxyPort;
            [EvbeDex.Common.Attributes.WebServiceDescription("This setting is currently unused.")]
            public string ftp_ProxyUsername;
            [EvbeDex.Common.Attributes.WebServiceDescription("This setting is currently unused.")]
            public string ftp_ProxyPassword;
        }

        /// <summary>
        /// List result for the obsolete GetAllSites and GetSitesForServer. Result, ResultCode and
        /// Message follow the same conventions as GenericResult.
        /// </summary>
        public struct SiteInfoArrayResult
        {
            [EvbeDex.Common.Attributes.WebServiceDescription("Returns true if the function call was successful.")]
            public bool Result;
            [EvbeDex.Common.Attributes.WebServiceDescription("A result code, which differs by function.")]
            public int ResultCode;
            [EvbeDex.Common.Attributes.WebServiceDescription("A text message explaining the results of the operation, including the reason for any failures.")]
            public string Message;
            /// <summary>
            /// Holds an empty array when the call succeeds but finds no sites. It stays null on
            /// every failure path, because those paths return before Sites is assigned.
            /// </summary>
            public SiteInfo[] Sites;
        }

        /// <summary>
        /// Single-site result for GetSiteStatus and the obsolete GetSite. On most failure paths
        /// Site is left at its default value. GetSiteStatus is the exception: it assigns a Site
        /// with an empty SiteStatus even when it fails.
        /// </summary>
        public struct SiteInfoResult
        {
            [EvbeDex.Common.Attributes.WebServiceDescription("Returns true if the function call was successful.")]
            public bool Result;
            [EvbeDex.Common.Attributes.WebServiceDescription("A result code, which differs by function.")]
            public int ResultCode;
            [EvbeDex.Common.Attributes.WebServiceDescription("A text message explaining the results of the operation, including the reason for any failures.")]
            public string Message;
            [EvbeDex.Common.Attributes.WebServiceDescription("Details about the site, as defined in the SiteInfo class.")]
            public SiteInfo Site;
        }

        /// <summary>
        /// Successor to SiteInfo. It replaces the single log directory with the full LogLocations
        /// list and adds ftp_LogWildcard and ftp_LogMaxDays, both read from the site's FTP
        /// settings. When a list method runs with IncludeDetails false, only ServerID, SiteID and
        /// DomainName are filled, and every other field keeps its default: null, 0 or false.
        /// </summary>
        public struct SiteSettingInfo
        {
            [EvbeDex.Common.Attributes.WebServiceDescription("The numerical ID of the server on which the site resides, as defined in RalveLia.")]
            public int ServerID;
            [EvbeDex.Common.Attributes.WebServiceDescription("The numerical ID that identifies this site within RalveLia.")]
            public int SiteID;
            [EvbeDex.Common.Attributes.WebServiceDescription("The display name for the site.  Typically, this will be in the format 'example.com'.")]
            public string DomainName;
            [EvbeDex.Common.Attributes.WebServiceDescription("The format of the log files for the site.  The value can be one of the following: <ul><li>ApacheCLF</li><li>ApacheNCSAEx</li><li>CLF</li><li>IIS</li><li>IPlanetCLF</li><li>NCSA</li><li>W3Cex</li></ul>")]
            public string LogFormat;
            [EvbeDex.Common.Attributes.WebServiceDescription("The folder that is used to store the RalveLia data files for the site.  Typically, this is 'C:\\SmarterLogs\\'.")]
            public string SmarterLogDirectory;
            [EvbeDex.Common.Attributes.WebServiceDescription("The number of months to store RalveLia data for the site before auto-deleting it.   0 indicates data will never be auto-deleted.")]
            public int SmarterLogMonthsBeforeDelete;
            [EvbeDex.Common.Attributes.WebServiceDescription("The file path that is used for exporting log files.  This path should be accessible through the file system and also through a website URL.")]
            public string ExportPath;
            [EvbeDex.Common.Attributes.WebServiceDescription("The web site URL that corresponds to the ExportPath value.")]
            public string ExportPathURL;
            [EvbeDex.Common.Attributes.WebServiceDescription("The numerical index of a timezone for the site.  Possible values for this can be found by opening the registry key 'HKLM\\SOFTWARE\\Microsoft\\Windows NT\\CurrentVersion\\Time Zones' and referring to the Index value for the time zones.  -1 indicates to use the default time zone for the server.")]
            public int TimeZoneIndex;
            [EvbeDex.Common.Attributes.WebServiceDescription("A list of objects defining where log files for the site are located.")]
            public List<ConfigLogLocation> LogLocations;
            [EvbeDex.Common.Attributes.WebServiceDescription("An indicator of the current status of the site.")]
            public string SiteStatus;
            [EvbeDex.Common.Attributes.WebServiceDescription("True if FTP downloaded logs are enabled for the site.")]
            public bool ftp_Enabled;
            [EvbeDex.Common.Attributes.WebServiceDescription("The hostname or IP Address of the FTP server.")]
            public string ftp_Server;
            [EvbeDex.Common.Attributes.WebServiceDescription("The port number to use to connect to the FTP server.")]
            public int ftp_port;
            [EvbeDex.Common.Attributes.WebServiceDescription("The username to be used to login to the FTP server.")]
            public string ftp_Username;
            [EvbeDex.Common.Attributes.WebServiceDescription("The password to be used to login to the FTP server.")]
            public string ftp_Password;
            [EvbeDex.Common.Attributes.WebServiceDescription("The number of hours between FTP download attempts.")]
            public int ftp_Interval;
            [EvbeDex.Common.Attributes.WebServiceDescription("The directory in which the logs are stored on the FTP server.")]
            public string ftp_Directory;
            [EvbeDex.Common.Attributes.WebServiceDescription("The wildcard of log files that will be searched for on the FTP server.  This should be in the format '*.log' or something similar.")]
            public string ftp_LogWildcard;
            /// <summary>
            /// Read from FtpSettings.LogMaxDays. Every method in this class that writes that value
            /// stores 1: the FTP add helper, SetFTPLogDetails, SetLogLocationDetails and
            /// SetLocalLogDetails.
            /// </summary>
            [EvbeDex.Common.Attributes.WebServiceDescription("The number of days old original log files should be before RalveLia attempts to delete them automatically.  0 indicates logs will never be auto-deleted.")]
            public int ftp_LogMaxDays;
            [EvbeDex.Common.Attributes.WebServiceDescription("This setting is currently unused.")]
            public string ftp_ProxyType;
            [EvbeDex.Common.Attributes.WebServiceDescription("This setting is currently unused.")]
            public string ftp_ProxyAddress;
            [EvbeDex.Common.Attributes.WebServiceDescription("This setting is currently unused.")]
            public int ftp_ProxyPort;
            [EvbeDex.Common.Attributes.WebServiceDescription("This setting is currently unused.")]
            public string ftp_ProxyUsername;
            [EvbeDex.Common.Attributes.WebServiceDescription("This setting is currently unused.")]
            public string ftp_ProxyPassword;
        }

        /// <summary>
        /// List result for GetAllSites2 and GetSitesForServer2. Sites is an empty array when the
        /// call succeeds with no sites, and null on failure.
        /// </summary>
        public struct SiteSettingInfoArrayResult
        {
            [EvbeDex.Common.Attributes.WebServiceDescription("Returns true if the function call was successful.")]
            public bool Result;
            [EvbeDex.Common.Attributes.WebServiceDescription("A result code, which differs by function.")]
            public int ResultCode;
            [EvbeDex.Common.Attributes.WebServiceDescription("A text message explaining the results of the operation, including the reason for any failures.")]
            public string Message;
            [EvbeDex.Common.Attributes.WebServiceDescription("An array of details about the sites, as defined in the SiteSettingInfo class.")]
            public SiteSettingInfo[] Sites;
        }

        /// <summary>
        /// Single-site result for GetSite2 and GetSiteByName. On success GetSiteByName sets only
        /// Result and Site, so ResultCode stays 0 and Message stays null. Clients of that method
        /// should test Result rather than ResultCode.
        /// </summary>
        public struct SiteSettingInfoResult
        {
            [EvbeDex.Common.Attributes.WebServiceDescription("Returns true if the function call was successful.")]
            public bool Result;
            [EvbeDex.Common.Attributes.WebServiceDescription("A result code, which differs by function.")]
            public int ResultCode;
            [EvbeDex.Common.Attributes.WebServiceDescription("A text message explaining the results of the operation, including the reason for any failures.")]
            public string Message;
            [EvbeDex.Common.Attributes.WebServiceDescription("Information about the site, as defined in the SiteSettingInfo class.")]
            public SiteSettingInfo Site;
        }

        #region Service Methods Square One - strings and ints galore

        /// <summary>
        /// Current add operation for sites that read their logs from log locations. It differs from
        /// AddSite3 only in filling in missing location GUIDs and in passing DomainUrl through.
        /// Authentication, validation, the staged saves and the rollback all happen in
        /// AddSiteWithTimeZoneIndex, so that helper's result codes apply here unchanged.
        /// </summary>
        [WebMethod(Description = "Adds a new site to RalveLia.  In the following variables, 'site owner' refers to the primary user for the site.")]
        [EvbeDex.Common.Attributes.WebMethodInput("authUserName", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("authPassword", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("soUserName", "The username for the site owner.")]
        [EvbeDex.Common.Attributes.WebMethodInput("soPassword", "The desired password for the site owner.")]
        [EvbeDex.Common.Attributes.WebMethodInput("soFirstName", "The first name of the site owner.")]
        [EvbeDex.Common.Attributes.WebMethodInput("soLastName", "The last name of the site owner.")]
        [EvbeDex.Common.Attributes.WebMethodInput("ServerID", "The ID of the server, as shown in the RalveLia interface.  If you are using a Professional or Free Edition of RalveLia, pass 1 for this value.")]
        [EvbeDex.Common.Attributes.WebMethodInput("SiteID", "A numerical ID for the new site.  To have one auto-assigned, pass 0 for this value.")]
        [EvbeDex.Common.Attributes.WebMethodInput("DomainName", "The display name for the site.  Typically, this will be in the format 'example.com'")]
        [EvbeDex.Common.Attributes.WebMethodInput("DomainUrl", "The URL for the site.  Typically this will be in the format 'http://www.example.com'")]
        [EvbeDex.Common.Attributes.WebMethodInput("LogFormat", "The format of the log files for the site.  The value can be one of the following: <ul><li>ApacheCLF</li><li>ApacheNCSAEx</li><li>CLF</li><li>IIS</li><li>IPlanetCLF</li><li>NCSA</li><li>W3Cex</li></ul>")]
        [EvbeDex.Common.Attributes.WebMethodInput("LogLocations", "A list of objects defining where log files for the site are located.")]
        [EvbeDex.Common.Attributes.WebMethodInput("SmarterLogDirectory", "The folder that should be used to store the RalveLia data files for the site.  Typically, this is 'C:\\SmarterLogs\\'.")]
        [EvbeDex.Common.Attributes.WebMethodInput("SmarterLogMonthsBeforeDelete", "The number of months to store RalveLia data for the site before auto-deleting it.   Passing -1 will use the default setting for the RalveLia installation.  Passing 0 will never auto-delete.")]
        [EvbeDex.Common.Attributes.WebMethodInput("ExportPath", "The file path that should be used for exporting log files.  This path should be accessible through the file system and also through a website URL.")]
        [EvbeDex.Common.Attributes.WebMethodInput("ExportPathURL", "The web site URL that corresponds to the ExportPath value passed.")]
        [EvbeDex.Common.Attributes.WebMethodInput("TimeZoneIndex", "The numerical index of a timezone for the site.  Possible values for this can be found by opening the registry key 'HKLM\\SOFTWARE\\Microsoft\\Windows NT\\CurrentVersion\\Time Zones' and finding the Index value for the time zone you wish to pass.  You may also pass -1 to use the default time zone for the server.")]
        public GenericResult AddSite4(
            string authUserName,
            string authPassword,
            string soUserName,
            string soPassword,
            string soFirstName,
            string soLastName,
            int ServerID,
            int SiteID,
            string DomainName,
            string DomainUrl,
            string LogFormat,
            List<ConfigLogLocation> LogLocations,
            string SmarterLogDirectory,
            int SmarterLogMonthsBeforeDelete,
            string ExportPath,
            string ExportPathURL,
            int TimeZoneIndex)
        {
            // This loop runs before authentication and outside any try block. A null LogLocations
            // list therefore throws here as a SOAP fault instead of returning a GenericResult.
            // Only entries that IsNullOrEmpty flags are given a new LocationGuid, and GUIDs
            // supplied by the caller are kept. The "N" format writes the GUID as 32 hexadecimal
            // digits with no hyphens or braces.
            foreach (ConfigLogLocation logLoc in LogLocations)
            {
                // Want to make certain this is a unique identifier. We don't usually do this because we count on the UI
                // to tell us what they should be. But under certain circumstances it's a pain to have to work with the GUIDs.
                if (logLoc.LocationGuid.IsNullOrEmpty())
                    logLoc.LocationGuid = Guid.NewGuid().ToString("N");
            }

            return AddSiteWithTimeZoneIndex(authUserName, authPassword, soUserName, soPassword, soFirstName, soLastName, ServerID, SiteID, DomainName, DomainUrl, LogFormat, LogLocations, SmarterLogDirectory, SmarterLogMonthsBeforeDelete, ExportPath, ExportPathURL, TimeZoneIndex);
        }

        /// <summary>
        /// Adds a site whose logs come from an FTP server instead of from log locations. All of the
        /// work happens in AddSiteWithFtpWithTimeZoneIndex, which stores an empty LogLocations list
        /// and enables FTP with the values given here. It returns the same result codes as the
        /// local variant, except that its success Message is empty.
        /// </summary>
        [WebMethod(Description = "Adds a site that pulls log files from FTP to RalveLia.")]
        [EvbeDex.Common.Attributes.WebMethodInput("authUserName", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("authPassword", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("soUserName", "The username for the site owner.")]
        [EvbeDex.Common.Attributes.WebMethodInput("soPassword", "The desired password for the site owner.")]
        [EvbeDex.Common.Attributes.WebMethodInput("soFirstName", "The first name of the site owner.")]
        [EvbeDex.Common.Attributes.WebMethodInput("soLastName", "The last name of the site owner.")]
        [EvbeDex.Common.Attributes.WebMethodInput("ServerID", "The ID of the server, as shown in the RalveLia interface.  If you are using a Professional or Free Edition of RalveLia, pass 1 for this value.")]
        [EvbeDex.Common.Attributes.WebMethodInput("SiteID", "A numerical ID for the new site.  To have one auto-assigned, pass 0 for this value.")]
        [EvbeDex.Common.Attributes.WebMethodInput("DomainName", "The display name for the site.  Typically, this will be in the format 'example.com'")]
        [EvbeDex.Common.Attributes.WebMethodInput("LogFormat", "The format of the log files for the site.  The value can be one of the following: <ul><li>ApacheCLF</li><li>ApacheNCSAEx</li><li>CLF</li><li>IIS</li><li>IPlanetCLF</li><li>NCSA</li><li>W3Cex</li></ul>")]
        [EvbeDex.Common.Attributes.WebMethodInput("LogWildcard", "The wildcard of log files that will be searched for on the FTP server.  This should be in the format '*.log' or something similar.")]
        [EvbeDex.Common.Attributes.WebMethodInput("LogDaysBeforeDelete", "This setting does not apply to FTP sites.  Set value to 0")]
        [EvbeDex.Common.Attributes.WebMethodInput("SmarterLogDirectory", "The folder that should be used to store the RalveLia data files for the site.  Typically, this is 'C:\\SmarterLogs\\'.")]
        [EvbeDex.Common.Attributes.WebMethodInput("SmarterLogMonthsBeforeDelete", "The number of months to store RalveLia data for the site before auto-deleting it.   Passing -1 will use the default setting for the RalveLia installation.  Passing 0 will never auto-delete.")]
        [EvbeDex.Common.Attributes.WebMethodInput("ExportPath", "The file path that should be used for exporting log files.  This path should be accessible through the file system and also through a website URL.")]
        [EvbeDex.Common.Attributes.WebMethodInput("ExportPathURL", "The web site URL that corresponds to the ExportPath value passed.")]
        [EvbeDex.Common.Attributes.WebMethodInput("TimeZoneIndex", "The numerical index of a timezone for the site.  Possible values for this can be found by opening the registry key 'HKLM\\SOFTWARE\\Microsoft\\Windows NT\\CurrentVersion\\Time Zones' and finding the Index value for the time zone you wish to pass.  You may also pass -1 to use the default time zone for the server.")]
        [EvbeDex.Common.Attributes.WebMethodInput("Directory", "The directory in which the logs are stored on the FTP server.")]
        [EvbeDex.Common.Attributes.WebMethodInput("ProxyType", "This setting is currently unused.")]
        [EvbeDex.Common.Attributes.WebMethodInput("ProxyAddress", "This setting is currently unused.")]        
        [EvbeDex.Common.Attributes.WebMethodInput("ProxyPort", "This setting is currently unused.")]
        [EvbeDex.Common.Attributes.WebMethodInput("ProxyUserName", "This setting is currently unused.")]
        [EvbeDex.Common.Attributes.WebMethodInput("ProxyPassword", "This setting is currently unused.")]        
        [EvbeDex.Common.Attributes.WebMethodInput("Server", "The hostname or IP Address of the FTP server.")]
        [EvbeDex.Common.Attributes.WebMethodInput("Port", "The port used to connect to the FTP server.")]        
        [EvbeDex.Common.Attributes.WebMethodInput("Username", "The username used to authenticate on the FTP server.")]
        [EvbeDex.Common.Attributes.WebMethodInput("Password", "The password used to authenticate on the FTP server.")]
        [EvbeDex.Common.Attributes.WebMethodInput("IntervalHours", "The number of hours between FTP download attempts.")]
        public GenericResult AddSiteWithFTP2(
            string authUserName, 
            string authPassword, 
            string soUserName, 
            string soPassword, 
            string soFirstName, 
            string soLastName, 
            int ServerID, 
            int SiteID, 
            string DomainName, 
            string LogFormat, 
            string LogWildcard, 
            int LogDaysBeforeDelete, 
            string SmarterLogDirectory, 
            int SmarterLogMonthsBeforeDelete, 
            string ExportPath, 
            string ExportPathURL, 
            int TimeZoneIndex, 
            string Directory, 
            string ProxyType, 
            string ProxyAddress, 
            int ProxyPort, 
            string ProxyUserName, 
            string ProxyPassword, 
            string Server, 
            int Port, 
            string Username, 
            string Password, 
            int IntervalHours)
        {
            // The arguments must stay in the helper's parameter order. Many neighbouring
            // parameters are strings, so a swapped pair would still compile but store values in
            // the wrong FTP or path fields.
            return AddSiteWithFtpWithTimeZoneIndex(authUserName, authPassword, soUserName, soPassword, soFirstName, soLastName, ServerID, SiteID, DomainName, LogFormat, LogWildcard, LogDaysBeforeDelete, SmarterLogDirectory, SmarterLogMonthsBeforeDelete, ExportPath, ExportPathURL, TimeZoneIndex, Directory, ProxyType, ProxyAddress, ProxyPort, ProxyUserName, ProxyPassword, Server, Port, Username, Password, IntervalHours);
        }

        /// <summary>
        /// Removes a site from the running service on its server and then from configuration. The
        /// owning server must be online: when ServiceCheck reports it inactive, nothing is deleted
        /// and -1 is returned with GlobalStrings.ServerNotOnline appended to the message. Result
        /// codes are 1 when deleted, -403 when authentication fails, and -1 for an offline server
        /// or any exception.
        /// </summary>
        [WebMethod(Description = "Deletes a site that exists in the RalveLia installation.")]
        [EvbeDex.Common.Attributes.WebMethodInput("authUserName", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("authPassword", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("SiteID", "The numerical ID of the site to delete, as defined in your RalveLia installation.")]
        [EvbeDex.Common.Attributes.WebMethodInput("DeleteFiles", "Pass true to delete the RalveLia data files for the site, or false to retain them.  In most cases, this parameter should be true.")]
        public GenericResult DeleteSite(
            string authUserName, 
            string authPassword, 
            int SiteID, 
            bool DeleteFiles)
        {
            GenericResult gr = new GenericResult();
            try
            {
                // Any exception from authentication becomes -403 with that exception's message,
                // and no later step runs. The same try, catch and return pattern opens nearly
                // every public method in this class.
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (Exception e)
            {
                gr.Result = false;
                gr.ResultCode = -403;
                gr.Message = e.Message;
                return gr;
            }
            try
            {
                // Other methods in this class test ConfigSite.GetOne against null. If it returns
                // null for an unknown ID, calling GetServer on it throws, and the outer catch
                // reports -1 with the exception text.
                ConfigServer server = ConfigSite.GetOne(SiteID).GetServer();
                if (ServiceCheck.IsServerActive(server.ID))
                {
                    IServiceOperations remoteObject =
                        QueryHelperFunctions.GetServerOperationsObject(server.IP);
                    // The remote call runs inside a RemotingTracker scope, which is disposed
                    // whether the call returns or throws. The remote delete comes before
                    // ConfigSite.Delete, so if the remote call throws, the configuration entry
                    // stays in place and the catch reports -1.
                    using (new EvbeDex.Common.IO.Logging.RemotingTracker())
                    {
                        remoteObject.DeleteSite(SiteID, DeleteFiles);
                    }
                    ConfigSite.Delete(SiteID);
                    gr.Result = true;
                    gr.ResultCode = 1;
                    gr.Message = string.Empty;
                }
                else
                {
                    gr.Result = false;
                    gr.ResultCode = -1;
                    gr.Message = "An error occurred while deleting the site. " + GlobalStrings.ServerNotOnline;
                }
                return gr;

            }
            catch (Exception e)
            {
                gr.Result = false;
                gr.ResultCode = -1;
                gr.Message = "An error occurred while deleting the site. " + e.Message;
                return gr;
            }
        }
        #endregion

        #region Service Methods Square One.a - based on new string and int functions
        /// <summary>
        /// Turns a site name into an ID and then calls DeleteSite. Authentication happens here and
        /// again inside DeleteSite, with the same credentials.
        /// </summary>
        [WebMethod(Description = "Deletes a site that exists in the RalveLia installation by site name instead of site ID.")]
        [EvbeDex.Common.Attributes.WebMethodInput("authUserName", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("authPassword", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("SiteName", "The name of the site to delete, as defined in your RalveLia installation.")]
        [EvbeDex.Common.Attributes.WebMethodInput("DeleteFiles", "Pass true to delete the RalveLia data files for the site, or false to retain them.  In most cases, this parameter should be true.")]
        public GenericResult DeleteSiteByName(
            string authUserName, 
            string authPassword, 
            string SiteName, 
            bool DeleteFiles)
        {
            GenericResult gr = new GenericResult();

            try
            {
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (Exception e)
            {
                gr.Result = false;
                gr.ResultCode = -403;
                gr.Message = e.Message;
                return gr;
            }

            // Every stored site is compared with EqualsInvariant, and the loop stops at the first
            // match. If no name matches, SiteID stays 0 and DeleteSite is called with 0. The
            // result for an unknown name is then whatever DeleteSite produces for ID 0.
            int SiteID = 0;
            foreach (ConfigSite site in ConfigSite.GetAll())
            {
                if (site.Name.EqualsInvariant(SiteName))
                {
                    SiteID = site.ID;
                    break;
                }
            }

            return DeleteSite(authUserName, authPassword, SiteID, DeleteFiles);
        }

        /// <summary>
        /// Lists every site in configuration. With IncludeDetails false, only identity fields are
        /// filled. With IncludeDetails true, each site costs one ConfigSiteSettings.GetOne, and its
        /// FTP settings are copied into the result, passwords included. An exception on any single
        /// site abandons the whole list: the result becomes -1 and Sites stays null.
        /// </summary>
        [WebMethod(Description = "Returns all sites that exist in the RalveLia installation.")]
        [EvbeDex.Common.Attributes.WebMethodInput("authUserName", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("authPassword", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("IncludeDetails", "Pass true to get details about each site, such as log file location and other configuration data.  Pass false if you just want a list of sites and their IDs.")]
        public SiteSettingInfoArrayResult GetAllSites2(
            string authUserName, 
            string authPassword, 
            bool IncludeDetails)
        {
            SiteSettingInfoArrayResult gr = new SiteSettingInfoArrayResult();
            List<SiteSettingInfo> siteList = new List<SiteSettingInfo>();
            try
            {
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (Exception e)
            {
                gr.Result = false;
                gr.ResultCode = -403;
                gr.Message = e.Message;
                return gr;
            }
            try
            {
                // The field mapping inside this loop matches GetSitesForServer2 and GetSite2 field
                // for field. A new SiteSettingInfo field has to be filled in all three places to
                // be returned consistently.
                foreach (ConfigSite site in ConfigSite.GetAll())
                {
                    SiteSettingInfo s = new SiteSettingInfo();
                    if (IncludeDetails)
                    {
                        var siteSettings = ConfigSiteSettings.GetOne(site.ID);
                        var ftpConfig = siteSettings.FtpSettings;
                        s.ExportPath = siteSettings.LogFileExportPath;
                        s.ExportPathURL = siteSettings.LogFileExportPathURL;
                        s.LogFormat = siteSettings.LogFileFormat;
                        s.SmarterLogDirectory = siteSettings.SmarterLogPath;
                        s.SmarterLogMonthsBeforeDelete = siteSettings.SmarterLogMaxMonths;
                        s.TimeZoneIndex = siteSettings.TimeZoneIndex;
                        s.SiteStatus = siteSettings.CurrentAction;
                        s.LogLocations = siteSettings.LogLocations;
                        s.ftp_Enabled = ftpConfig.Enabled;
                        s.ftp_Server = ftpConfig.Server;
                        s.ftp_port = ftpConfig.Port;
                        s.ftp_Username = ftpConfig.Username;
                        s.ftp_Password = ftpConfig.Password;
                        s.ftp_Directory = ftpConfig.Directory;
                        s.ftp_Interval = ftpConfig.Interval;
                        s.ftp_LogWildcard = ftpConfig.LogFileWildcard;
                        s.ftp_LogMaxDays = ftpConfig.LogMaxDays;
                        s.ftp_ProxyAddress = ftpConfig.ProxyAddress;
                        s.ftp_ProxyPassword = ftpConfig.ProxyPassword;
                        s.ftp_ProxyPort = ftpConfig.ProxyPort;
                        s.ftp_ProxyType = ftpConfig.ProxyType;
                        s.ftp_ProxyUsername = ftpConfig.ProxyUsername;
                    }
                    // The identity fields are assigned after the detail block, so they are present
                    // whether or not details were requested.
                    s.ServerID = site.ServerID;
                    s.SiteID = site.ID;
                    s.DomainName = site.Name;
                    siteList.Add(s);
                }
                // An installation with no sites still succeeds with ResultCode 1 and returns an
                // empty array, not null.
                gr.Result = true;
                gr.ResultCode = 1;
                gr.Message = string.Empty;
                gr.Sites = siteList.ToArray();
                return gr;
            }
            catch (Exception e)
            {
                gr.Result = false;
                gr.ResultCode = -1;
                gr.Message = "An error occurred while getting the sites. " + e.Message;
                return gr;
            }
        }

        /// <summary>
        /// Works like GetAllSites2, but iterates only the sites that ConfigSite.GetAllForServer
        /// returns for ServerID. Its result codes and IncludeDetails behaviour are the same.
        /// </summary>
        [WebMethod(Description = "Returns details about all sites for a single server in RalveLia.")]
        [EvbeDex.Common.Attributes.WebMethodInput("authUserName", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("authPassword", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("ServerID", "The numerical ID of the server, as defined in your RalveLia installation.  For Professional and Free Edition, pass 1 as the value.")]
        [EvbeDex.Common.Attributes.WebMethodInput("IncludeDetails", "Pass true to get details about each site, such as log file location and other configuration data.  Pass false if you just want a list of sites and their IDs.")]
        public SiteSettingInfoArrayResult GetSitesForServer2(
            string authUserName, 
            string authPassword, 
            int ServerID, 
            bool IncludeDetails)
        {
            SiteSettingInfoArrayResult gr = new SiteSettingInfoArrayResult();
            List<SiteSettingInfo> siteList = new List<SiteSettingInfo>();
            try
            {
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (Exception e)
            {
                gr.Result = false;
                gr.ResultCode = -403;
                gr.Message = e.Message;
                return gr;
            }
            try
            {
                // If the server ID has no sites, the loop does not run, and the call succeeds with
                // an empty Sites array.
                foreach (ConfigSite site in ConfigSite.GetAllForServer(ServerID))
                {
                    SiteSettingInfo s = new SiteSettingInfo();
                    if (IncludeDetails)
                    {
                        var siteSettings = ConfigSiteSettings.GetOne(site.ID);
                        var ftpConfig = siteSettings.FtpSettings;
                        s.ExportPath = siteSettings.LogFileExportPath;
                        s.ExportPathURL = siteSettings.LogFileExportPathURL;
                        s.LogLocations = siteSettings.LogLocations;
                        s.LogFormat = siteSettings.LogFileFormat;
                        s.SmarterLogDirectory = siteSettings.SmarterLogPath;
                        s.SmarterLogMonthsBeforeDelete = siteSettings.SmarterLogMaxMonths;
                        s.TimeZoneIndex = siteSettings.TimeZoneIndex;
                        s.SiteStatus = siteSettings.CurrentAction;
                        s.ftp_Enabled = ftpConfig.Enabled;
                        s.ftp_Server = ftpConfig.Server;
                        s.ftp_port = ftpConfig.Port;
                        s.ftp_Username = ftpConfig.Username;
                        s.ftp_Password = ftpConfig.Password;
                        s.ftp_Directory = ftpConfig.Directory;
                        s.ftp_Interval = ftpConfig.Interval;
                        s.ftp_LogWildcard = ftpConfig.LogFileWildcard;
                        s.ftp_LogMaxDays = ftpConfig.LogMaxDays;
                        s.ftp_ProxyAddress = ftpConfig.ProxyAddress;
                        s.ftp_ProxyPassword = ftpConfig.ProxyPassword;
                        s.ftp_ProxyPort = ftpConfig.ProxyPort;
                        s.ftp_ProxyType = ftpConfig.ProxyType;
                        s.ftp_ProxyUsername = ftpConfig.ProxyUsername;
                    }
                    s.ServerID = site.ServerID;
                    s.SiteID = site.ID;
                    s.DomainName = site.Name;
                    siteList.Add(s);
                }
                gr.Result = true;
                gr.ResultCode = 1;
                gr.Message = string.Empty;
                gr.Sites = siteList.ToArray();
                return gr;
            }
            catch (Exception e)
            {
                gr.Result = false;
                gr.ResultCode = -1;
                gr.Message = "An error occurred while getting the sites. " + e.Message;
                return gr;
            }
        }

        /// <summary>
        /// Always returns full details for one site ID. Identity fields come from ConfigSite, and
        /// everything else comes from ConfigSiteSettings, looked up separately by the same ID. If
        /// either lookup returns null, the first dereference throws, and the catch reports -1 with
        /// the exception message.
        /// </summary>
        [WebMethod(Description = "Returns the configuration details about one site in RalveLia.")]
        [EvbeDex.Common.Attributes.WebMethodInput("authUserName", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("authPassword", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("SiteID", "The numerical ID of the site to get information about, as defined in your RalveLia installation.")]
        public SiteSettingInfoResult GetSite2(
            string authUserName, 
            string authPassword,
            int SiteID)
        {
            SiteSettingInfoResult gr = new SiteSettingInfoResult();
            try
            {
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (Exception e)
            {
                gr.Result = false;
                gr.ResultCode = -403;
                gr.Message = e.Message;
                return gr;
            }
            try
            {
                // Both records are read even though the ID is the same, because name and server
                // come from ConfigSite while paths, format and status come from the settings
                // record.
                ConfigSite site = ConfigSite.GetOne(SiteID);
                var siteSettings = ConfigSiteSettings.GetOne(SiteID);
                var ftpConfig = siteSettings.FtpSettings;
                SiteSettingInfo s = new SiteSettingInfo();
                s.ExportPath = siteSettings.LogFileExportPath;
                s.ExportPathURL = siteSettings.LogFileExportPathURL;
                s.LogLocations = siteSettings.LogLocations;
                s.LogFormat = siteSettings.LogFileFormat;
                s.SmarterLogDirectory = siteSettings.SmarterLogPath;
                s.SmarterLogMonthsBeforeDelete = siteSettings.SmarterLogMaxMonths;
                s.TimeZoneIndex = siteSettings.TimeZoneIndex;
                s.ServerID = site.ServerID;
                s.SiteID = site.ID;
                s.DomainName = site.Name;
                s.SiteStatus = siteSettings.CurrentAction;
                s.ftp_Enabled = ftpConfig.Enabled;
                s.ftp_Server = ftpConfig.Server;
                s.ftp_port = ftpConfig.Port;
                s.ftp_Username = ftpConfig.Username;
                s.ftp_Password = ftpConfig.Password;
                s.ftp_Directory = ftpConfig.Directory;
                s.ftp_Interval = ftpConfig.Interval;
                s.ftp_ProxyAddress = ftpConfig.ProxyAddress;
                s.ftp_ProxyPassword = ftpConfig.ProxyPassword;
                s.ftp_ProxyPort = ftpConfig.ProxyPort;
                s.ftp_ProxyType = ftpConfig.ProxyType;
                s.ftp_ProxyUsername = ftpConfig.ProxyUsername;
                s.ftp_LogWildcard = ftpConfig.LogFileWildcard;
                s.ftp_LogMaxDays = ftpConfig.LogMaxDays;
                gr.Result = true;
                gr.ResultCode = 1;
                gr.Message = string.Empty;
                gr.Site = s;
                return gr;
            }
            catch (Exception e)
            {
                gr.Result = false;
                gr.ResultCode = -1;
                gr.Message = "An error occurred while getting the site. " + e.Message;
                return gr;
            }
        }

        /// <summary>
        /// Built on GetAllSites2 with details turned on, so it loads the settings of every site in
        /// order to return one. Authentication happens inside that call. Its -403 or -1 failure is
        /// passed on with the same code and message.
        /// </summary>
        [WebMethod(Description = "Returns the configuration details about one site in RalveLia (identified by name).")]
        [EvbeDex.Common.Attributes.WebMethodInput("authUserName", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("authPassword", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("siteName", "The name of the site to get information about, as defined in your RalveLia installation.")]
        public SiteSettingInfoResult GetSiteByName(
            string authUserName,
            string authPassword,
            string siteName)
        {
            // A failure result is copied field by field into the single-site shape. Site is left
            // at its default value.
            var allSitesResult = GetAllSites2(authUserName, authPassword, true);
            if (!allSitesResult.Result)
                return new SiteSettingInfoResult{ Result = false, Message = allSitesResult.Message, ResultCode = allSitesResult.ResultCode };

            try
            {
                // First returns the earliest site whose DomainName matches under EqualsInvariant.
                // When nothing matches it throws InvalidOperationException, which the catch below
                // turns into -1. When two sites share a name, the one that ConfigSite.GetAll lists
                // first is returned.
                var site = allSitesResult.Sites.First(p => p.DomainName.EqualsInvariant(siteName));

                // On success only Result and Site are set. ResultCode therefore stays 0 and
                // Message stays null, unlike the other readers, which return 1 and an empty
                // string.
                var result = new SiteSettingInfoResult();
                result.Result = true;
                result.Site = site;
                return result;
            }
            catch (Exception e)
            {
                return new SiteSettingInfoResult
                {
                    Result = false,
                    ResultCode = -1,
                    Message = "An error occurred while getting the site. " + e.Message
                };
            }
        }

        /// <summary>
        /// Returns selected per-site values as key=value strings through an out array. The match is
        /// case-insensitive, but the key is echoed in the caller's casing: asking for "maxrank" on
        /// a site whose limit is 50 returns "maxrank=50". Unknown keys are skipped without error,
        /// and an empty key array means all five known keys. Codes are 0 on success (see below),
        /// -403 when authentication fails, and -1 for a bad or unknown site ID.
        /// </summary>
        [WebMethod(Description = "Gets the values of named settings for a site.")]
        [EvbeDex.Common.Attributes.WebMethodInput("authUserName", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("authPassword", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("SiteID", "The numerical ID of the site, as defined in your RalveLia installation.")]
        [EvbeDex.Common.Attributes.WebMethodInput("keys", "The settings that you wish to retrieve from the installation.  Possible keys are:<ul><li>SiteUrl: The base URL of the site</li><li>MaxCampaigns: The number of SEO Campaigns allowed for the site</li><li>MaxKeywords: The number of SEO Keywords allowed for the site</li><li>MaxRank: The maximum ranking to retrieve during SEO passes for the site</li><li>MaxCompetitors: The maximum number of SEO Competitors allowed for the site</li></ul>")]
        [EvbeDex.Common.Attributes.WebMethodInput("values", "(OUT) The values of the keys requested, in the format 'key=value'")]
        public GenericResult GetRequestedSettings(
            string authUserName,
            string authPassword,
            int SiteID,
            string[] keys,
            out string[] values
            )
        {
            // C# requires every out parameter to be assigned before any return. The empty array is
            // set here so that the early failure returns below compile and hand the caller a
            // non-null array.
            List<string> returnValues = new List<string>();
            values = returnValues.ToArray();

            // Result starts as true, so the success path needs no assignment. ResultCode is never
            // set on success and stays 0.
            GenericResult gr = new GenericResult() { Result = true };

            try
            {
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (Exception e)
            {
                gr.Result = false;
                gr.ResultCode = -403;
                gr.Message = e.Message;
                return gr;
            }
            // An ID below 1 and an ID with no stored site both return -1, so only Message tells
            // these two failures apart.
            if (SiteID < 1)
            {
                gr.Result = false;
                gr.ResultCode = -1;
                gr.Message = "Invalid Site ID.";
                return gr;
            }
            var siteConfig = ConfigSite.GetOne(SiteID);
            if (siteConfig == null)
            {
                gr.Result = false;
                gr.ResultCode = -1;
                gr.Message = "Site does not exist";
                return gr;
            }

            var siteSettings = siteConfig.GetSiteSettings();
            // validKeys is a lazy LINQ sequence, so each Contains call below lowercases the five
            // names again. It acts as the whitelist, while validSiteSettingsKeys itself supplies
            // the default key list.
            var validKeys = validSiteSettingsKeys.Select(k => k.ToLowerInvariant());

            // An empty request expands to all five keys in declared order: SiteUrl, MaxKeywords,
            // MaxCompetitors, MaxRank, MaxCampaigns. Each is echoed in that casing. A null array
            // throws at Length, outside any try block.
            if (keys.Length == 0)
                keys = validSiteSettingsKeys.ToArray();
            foreach (var key in keys)
            {
                // Each key has its own empty catch, so a failure while reading one setting drops
                // only that key, and the other keys are still returned. A key requested twice
                // produces two identical entries.
                try
                {
                    if (!validKeys.Contains(key.ToLowerInvariant()))
                        continue;

                    // The case labels must stay in step with validSiteSettingsKeys. A name added
                    // to the array without a matching case here passes the whitelist but adds
                    // nothing to the output.
                    switch (key.ToLowerInvariant())
                    {
                        case "siteurl":
                            returnValues.Add(key + "=" + siteSettings.DomainUrl);
                            break;
                        case "maxcampaigns":
                            returnValues.Add(key + "=" + siteSettings.SeoMaxCampaigns);
                            break;
                        case "maxkeywords":
                            returnValues.Add(key + "=" + siteSettings.SeoMaxKeywords);
                            break;
                        case "maxrank":
                            returnValues.Add(key + "=" + siteSettings.SeoMaxRankingToRetrieve);
                            break;
                        case "maxcompetitors":
                            returnValues.Add(key+ "=" + siteSettings.SeoMaxCompetitors);
                            break;
                    }
                }
                catch { }
            }

            // values is rebuilt from the list only at this point. The early failure returns above
            // leave the empty array assigned at the start.
            values = returnValues.ToArray();

            return gr;
        }

        /// <summary>
        /// One list of setting names shared by GetRequestedSettings and SetRequestedSettings. Both
        /// use it, lowercased, as a whitelist, and GetRequestedSettings also uses it as the default
        /// request list. Its order decides the output order when the caller asks for no keys in
        /// particular.
        /// </summary>
        private readonly string[] validSiteSettingsKeys = new string[]
    {
     		"SiteUrl", "MaxKeywords", "MaxCompetitors", "MaxRank", "MaxCampaigns"
    };

        /// <summary>
        /// Applies key=value strings to one site's settings and saves once at the end. Each pair is
        /// handled on its own: a pair that is malformed, names an unknown key or holds an
        /// unparsable number is skipped without error. Result true therefore only means that the
        /// site was found and the save ran, not that every pair was applied.
        /// </summary>
        [WebMethod(Description = "Sets the passed configuration settings for a site.")]
        [EvbeDex.Common.Attributes.WebMethodInput("authUserName", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("authPassword", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("SiteID", "The numerical ID of the site to modify, as defined in your RalveLia installation.")]
        [EvbeDex.Common.Attributes.WebMethodInput("keyValuePairs", "A list of variables to set, formatted as key=value pairs.  Possible keys are:<ul><li>SiteUrl: The base URL of the site</li><li>MaxCampaigns: The number of SEO Campaigns allowed for the site</li><li>MaxKeywords: The number of SEO Keywords allowed for the site</li><li>MaxRank: The maximum ranking to retrieve during SEO passes for the site</li><li>MaxCompetitors: The maximum number of SEO Competitors allowed for the site</li></ul>")]
        public GenericResult SetRequestedSettings(
            string authUserName,
            string authPassword,
            int SiteID,
            string[] keyValuePairs)
        {
            GenericResult gr = new GenericResult() { Result = true };

            try
            {
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (Exception e)
            {
                gr.Result = false;
                gr.ResultCode = -403;
                gr.Message = e.Message;
                return gr;
            }
            if (SiteID < 1)
            {
                gr.Result = false;
                gr.ResultCode = -1;
                gr.Message = "Invalid Site ID.";
                return gr;
            }
            var siteConfig = ConfigSite.GetOne(SiteID);
            if (siteConfig == null)
            {
                gr.Result = false;
                gr.ResultCode = -1;
                gr.Message = "Site does not exist";
                return gr;
            }

            var siteSettings = siteConfig.GetSiteSettings();
            var validKeys = validSiteSettingsKeys.Select(k => k.ToLowerInvariant());

            // A null keyValuePairs array throws at the foreach, outside any try block, before
            // anything is saved.
            foreach (var keypair in keyValuePairs)
            {
                try
                {
                    // If SplitAndTrim returns fewer than two parts, kp[1] throws and the empty
                    // catch skips the pair. Only the key is lowercased; the value keeps its
                    // casing.
                    var kp = keypair.SplitAndTrim('=');
                    var key = kp[0].ToLowerInvariant();
                    var value = kp[1];

                    if (!validKeys.Contains(key))
                        continue;

                    switch (key)
                    {
                        case "siteurl":
                            siteSettings.DomainUrl = value.StartsWithInvariant("http") ? value : "http://" + value;
                            break;
                        case "maxcampaigns":
                            // int.Parse throws on text such as "ten", "5.5" or a number beyond the
                            // Int32 range. The throw is caught for that pair only, so the previous
                            // number stays: "MaxCampaigns=5" stores 5, while "MaxCampaigns=5.5"
                            // changes nothing.
                            siteSettings.SeoMaxCampaigns = int.Parse(value);
                            break;
                        case "maxkeywords":
                            siteSettings.SeoMaxKeywords = int.Parse(value);
                            break;
                        case "maxrank":
                            siteSettings.SeoMaxRankingToRetrieve = int.Parse(value);
                            break;
                        case "maxcompetitors":
                            siteSettings.SeoMaxCompetitors = int.Parse(value);
                            break;
                    }
                }
                catch { }
            }

            // Save runs even when no pair was applied. Unlike the update and add paths, this
            // method does not call ServiceCommunication.UpdateOneSite after saving.
            siteSettings.Save();

            return gr;
        }
        #endregion

        #region Service Methods One - strings and ints galore

        /// <summary>
        /// Asks the running service on the site's server for the live status. GetSite2, by
        /// contrast, reports the stored CurrentAction. Only SiteStatus is filled in the returned
        /// SiteInfo; every other field keeps its default value.
        /// </summary>
        [WebMethod(Description = "Returns the status for one site in RalveLia.")]
        [EvbeDex.Common.Attributes.WebMethodInput("authUserName", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("authPassword", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("SiteID", "The numerical ID of the site to get information about, as defined in your RalveLia installation.")]
        public SiteInfoResult GetSiteStatus(
            string authUserName, 
            string authPassword, 
            int SiteID)
        {
            SiteInfo s = new SiteInfo();
            SiteInfoResult gr = new SiteInfoResult();
            string objSearchStatus = "";
            try
            {
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (Exception e)
            {
                gr.Result = false;
                gr.ResultCode = -403;
                gr.Message = e.Message;
                return gr;
            }
            try
            {
                // A missing site or server throws on dereference. The catch below then reports -1
                // with the exception message.
                int svrID = ConfigSite.GetOne(SiteID).ServerID;
                var server = ConfigServer.GetOne(svrID);
                // When the server is offline the result is -1, but Site is still assigned, with an
                // empty status. Clients therefore see a Site value even on this failure.
                if (!ServiceCheck.IsServerActive(server.ID))
                {
                    gr.Message = "Cannot retrieve site status.";
                    gr.Result = false;
                    gr.ResultCode = -1;
                    s.SiteStatus = string.Empty;
                    gr.Site = s;
                    return gr;
                }
                IServiceOperations remoteObject =
                    QueryHelperFunctions.GetServerOperationsObject(server.IP);
                List<RalveLia.Config.Remoting.POCO.SiteStatusInfo> sites;
                using (new EvbeDex.Common.IO.Logging.RemotingTracker())
                {
                    // The service returns a list of statuses, and the entry for this site is found
                    // by SiteID below.
                    sites = remoteObject.GetAllSiteStatuses();
                }
                if (sites != null)
                {
                    // A site missing from a non-null list is not treated as an error: the status
                    // stays the empty string and the call succeeds with 1. Only a null list counts
                    // as failure.
                    var status = sites.FirstOrDefault(p => p.SiteID == SiteID);
                    if (status != null)
                        objSearchStatus = status.Status;
                    s.SiteStatus = objSearchStatus;
                }
                else
                {
                    gr.Message = "Cannot retrieve site status.";
                    gr.Result = false;
                    gr.ResultCode = -1;
                    s.SiteStatus = string.Empty;
                    gr.Site = s;
                    return gr;
                }
                gr.Message = string.Empty;
                gr.Result = true;
                gr.ResultCode = 1;
                gr.Site = s;
                return gr;

            }
            catch (Exception e)
            {
                gr.Result = false;
                gr.ResultCode = -1;
                gr.Message = "An error occurred while getting the site status. " + e.Message;
                return gr;
            }
        }

        /// <summary>
        /// Public entry point for moving a site, with the destination log locations passed as a
        /// list. MoveSiteToServer authenticates and then chooses between a full move and a
        /// configuration-only move according to CopyFiles.
        /// </summary>
        [WebMethod(Description = "Moves one site from one server to another within a single RalveLia installation.  Note that this function will only function properly when RalveLia is licensed as Enterprise Edition.")]
        [EvbeDex.Common.Attributes.WebMethodInput("authUserName", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("authPassword", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("SiteID", "The numerical ID of the site to move, as defined in your RalveLia installation.")]
        [EvbeDex.Common.Attributes.WebMethodInput("DestServerID", "The numerical ID of the server to which the site should be moved, as defined in RalveLia.")]
        [EvbeDex.Common.Attributes.WebMethodInput("DestSmarterLogPath", "The SmarterLog path that should be used on the new server.")]
        [EvbeDex.Common.Attributes.WebMethodInput("DestConfigLogPaths", "The new log locations as they should be configured once the site move is complete.  Paths should be relative to the new server.")]
        [EvbeDex.Common.Attributes.WebMethodInput("DestExportPath", "The new export log file path relative to the new server.")]
        [EvbeDex.Common.Attributes.WebMethodInput("DestExportPathURL", "The web site URL that represents the DestExportPath.")]
        [EvbeDex.Common.Attributes.WebMethodInput("CopyFiles", "Pass true to have RalveLia copy all SmarterLog data from the source server to the destination.  Pass false if you only wish to have the configuration changed without any data files being moved.  (Note that passing false may result in a loss of data)")]
        public GenericResult MoveSite2(
            string authUserName,
            string authPassword,
            int SiteID,
            int DestServerID,
            string DestSmarterLogPath,
            List<ConfigLogLocation> DestConfigLogPaths,
            string DestExportPath,
            string DestExportPathURL,
            bool CopyFiles)
        {
            return MoveSiteToServer(authUserName, authPassword, SiteID, DestServerID, DestSmarterLogPath, DestConfigLogPaths, DestExportPath, DestExportPathURL, CopyFiles);
        }

        #endregion

        #region Private supporting functions

        /// <summary>
        /// Turns the status string returned by the two move helpers into a GenericResult, judged by
        /// the text before the first colon. "OK: Move initiated" gives 1 with an empty Message.
        /// "ERROR: Site does not exist" gives -3 with the full text. Any other reply, such as a
        /// destination check message with neither prefix, gives -2 with that text.
        /// </summary>
        private GenericResult MoveSiteToServer(
            string authUserName, 
            string authPassword, 
            int SiteID, 
            int DestServerID, 
            string DestSmarterLogPath, 
            List<ConfigLogLocation> DestConfigLogPaths,
            string DestExportPath, 
            string DestExportPathURL, 
            bool CopyFiles)
        {
            GenericResult gr = new GenericResult();
            // result starts as the empty string, so the catch below always has a string to report.
            // If a helper throws before returning, Message is that empty string.
            string result = "";

            try
            {
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (Exception e)
            {
                gr.Result = false;
                gr.ResultCode = -403;
                gr.Message = e.Message;
                return gr;
            }

            try
            {
                // CopyFiles true goes through internalMoveSite, which checks both servers and
                // starts the move on the destination. CopyFiles false only rewrites configuration
                // and leaves existing data files where they are.
                result = CopyFiles
                    ? internalMoveSite(SiteID, DestServerID, DestSmarterLogPath, DestConfigLogPaths, DestExportPath, DestExportPathURL)
                    : moveSiteConfigOnly(SiteID, DestServerID, DestSmarterLogPath, DestConfigLogPaths, DestExportPath, DestExportPathURL);

                // A null result becomes "" and falls to the default branch with -2. Split(':')[0]
                // on text that has no colon returns the whole text, so a bare "OK" also counts as
                // success.
                switch ((result ?? "").Split(':')[0])
                {
                    case "ERROR":
                        gr.Result = false;
                        gr.ResultCode = -3;
                        gr.Message = result;
                        return gr;

                    case "OK":
                        gr.Result = true;
                        gr.ResultCode = 1;
                        gr.Message = string.Empty;
                        return gr;

                    default:
                        gr.Result = false;
                        gr.ResultCode = -2;
                        gr.Message = result;
                        return gr;

                }
            }
            catch
            {
                gr.Result = false;
                gr.ResultCode = -1;
                gr.Message = result;
                return gr;
            }
        }

        /// <summary>
        /// Points a site at another server in configuration only. It checks, in this order, that
        /// the site exists, that no CurrentAction is in progress and that the destination server
        /// exists. Each failed check returns an "ERROR:" string, which MoveSiteToServer maps to -3.
        /// Exceptions are caught here and returned as "ERROR: " plus the message.
        /// </summary>
        private string moveSiteConfigOnly(
            int siteID,
            int MoveServerID,
            string MoveSmarterLogPath,
            List<ConfigLogLocation> NewLogPaths,
            string newLogFileExportPath,
            string newLogFileExportPathURL)
        {
            try
            {
                var site = ConfigSite.GetOne(siteID);
                if (site == null)
                    return "ERROR: Site does not exist";
                var siteSettings = site.GetSiteSettings();
                if (siteSettings.CurrentAction != "")
                    return "ERROR: Site already performing action: " + siteSettings.CurrentAction;
                if (ConfigServer.GetOne(MoveServerID) == null)
                    return "ERROR: Destination server doesn't exist";

                // The ConfigSite record is saved before the settings. If the settings save throws,
                // the site already names the new server while its settings still hold the old
                // server and paths.
                site.ServerID = MoveServerID;
                site.Save();
                siteSettings.ServerID = MoveServerID;
                siteSettings.SmarterLogPath = MoveSmarterLogPath;
                // A null or empty list keeps the current log locations, so a caller can move a
                // site without restating them. SmarterLogPath and both export values are always
                // overwritten with whatever was passed.
                if (NewLogPaths != null && NewLogPaths.Count > 0)
                    siteSettings.LogLocations = NewLogPaths;
                siteSettings.LogFileExportPath = newLogFileExportPath;
                siteSettings.LogFileExportPathURL = newLogFileExportPathURL;
                siteSettings.Save();
                // UpdateOneSite has no try block of its own here. If it throws, the catch returns
                // an "ERROR:" string even though both saves have already happened.
                ServiceCommunication.UpdateOneSite(siteID);
                return "OK: Site configuration moved";
            }
            catch (Exception ex)
            {
                return "ERROR: " + ex.Message;
            }
        }

        /// <summary>
        /// Shared body of UpdateSite, UpdateSite2 and UpdateSite3. It rewrites the name, format,
        /// log locations, storage path, retention, export paths and time zone in one pass.
        /// LogLocations is replaced rather than merged, and FTP settings are left untouched. Codes
        /// are 1 when saved, -403 when authentication fails, and -1 for an invalid ID, an empty
        /// name, an unknown site or a save exception.
        /// </summary>
        private GenericResult UpdateSiteWithTimeZoneIndex(
            string authUserName, 
            string authPassword, 
            int SiteID, 
            string DomainName, 
            string LogFormat, 
            List<ConfigLogLocation> LogLocations, 
            string SmarterLogDirectory, 
            int SmarterLogMonthsBeforeDelete, 
            string ExportPath, 
            string ExportPathURL, 
            int TimeZoneIndex)
        {
            GenericResult gr = new GenericResult();
            try
            {
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (Exception e)
            {
                gr.Result = false;
                gr.ResultCode = -403;
                gr.Message = e.Message;
                return gr;
            }

            // Validation
            if (SiteID < 1)
            {
                gr.Result = false;
                gr.ResultCode = -1;
                gr.Message = "Invalid Site ID.";
                return gr;
            }
            // Only the exact empty string is refused. A null DomainName passes this check.
            if (DomainName == "")
            {
                gr.Result = false;
                gr.ResultCode = -1;
                gr.Message = "Invalid Site Name.";
                return gr;
            }

            ConfigSite site = ConfigSite.GetOne(SiteID);
            if (site == null)
            {
                gr.Result = false;
                gr.ResultCode = -1;
                gr.Message = "Site does not exist";
                return gr;
            }
            // -1 asks for the installation default from
            // AppConfigFile.Settings.DefaultSmarterLogFileMonths. Zero and every other value are
            // stored as given.
            if (SmarterLogMonthsBeforeDelete == -1)
            {
                SmarterLogMonthsBeforeDelete = AppConfigFile.Settings.DefaultSmarterLogFileMonths;
            }

            // The settings lookup happens outside the try block below, so an exception from it
            // propagates to the caller instead of becoming a result.
            ConfigSiteSettings siteSettings = ConfigSiteSettings.GetOne(SiteID);
            try
            {
                // The site name is saved before the settings. If the settings save then fails,
                // ConfigSite already carries the new name while the settings keep their old
                // values, and the catch reports -1.
                site.Name = DomainName;
                site.Save();
                Thread.Sleep(5);
                siteSettings.DomainName = DomainName;
                // Unlike the add helpers, this path stores LogFormat exactly as passed. It applies
                // no case normalisation and does not check the value against the seven known
                // names.
                siteSettings.LogLocations = LogLocations;
                siteSettings.LogFileFormat = LogFormat;
                siteSettings.SmarterLogPath = SmarterLogDirectory;
                siteSettings.SmarterLogMaxMonths = SmarterLogMonthsBeforeDelete;
                siteSettings.LogFileExportPath = ExportPath;
                siteSettings.LogFileExportPathURL = ExportPathURL;
                siteSettings.TimeZoneIndex = TimeZoneIndex;
                siteSettings.Save();

                // A failure to notify the running service is ignored. Success here means the
                // configuration was saved, not that the service has taken it up.
                try
                {
                    ServiceCommunication.UpdateOneSite(siteSettings.SiteID);
                }
                catch { }
                Thread.Sleep(5);
                gr.Result = true;
                gr.ResultCode = 1;
                gr.Message = string.Empty;
                return gr;
            }
            catch (Exception e)
            {
                gr.Result = false;
                gr.ResultCode = -1;
                gr.Message = "An error occurred while saving the site settings. " + e.Message;
                return gr;
            }
        }

        /// <summary>
        /// Starts a move that copies data and returns a status string rather than a GenericResult.
        /// It is public but has no WebMethod attribute, so other code can call it but it is not a
        /// service operation, and it does not authenticate. Each stage writes a numbered line to
        /// the Move log, so the last step logged shows how far a failed move got.
        /// </summary>
        public string internalMoveSite(
            int siteID, 
            int MoveServerID, 
            string MoveSmarterLogPath, 
            List<ConfigLogLocation> NewLogPaths, 
            string newLogFileExportPath, 
            string newLogFileExportPathURL)
        {
            string result = "";

            try
            {
                RalveLia.Config.Utility.Logging.Log.Move.Add("Moving " + siteID + " - Step 1");
                var site = RalveLia.Config.ConfigSite.GetOne(siteID);
                if (site == null)
                {
                    return "ERROR: Site does not exist";
                }

                var siteSettings = site.GetSiteSettings();
                RalveLia.Config.Utility.Logging.Log.Move.Add("Moving " + siteID + " - Step 2");
                // A non-empty CurrentAction blocks the move. This is the same field that is set to
                // "Moving" further down, so a second move request for the same site is refused
                // while a move is recorded.
                if (siteSettings.CurrentAction != "")
                {
                    return "ERROR: Site already performing action: " + siteSettings.CurrentAction;
                }

                var sourceServer = RalveLia.Config.ConfigServer.GetOne(site.ServerID);
                var destServer = RalveLia.Config.ConfigServer.GetOne(MoveServerID);

                if (sourceServer == null)
                {
                    return "ERROR: Source server doesn't exist";
                }

                if (destServer == null)
                {
                    return "ERROR: Destination server doesn't exist";
                }

                RalveLia.Config.Utility.Logging.Log.Move.Add("Moving " + siteID + " - Step 3 - from " + sourceServer.Name + " to " + destServer.Name);

                //Check sources
                long? objSourceSize = 0;
                // The source server must be online and must report a folder size. An offline
                // source and a null size both return the same "ERROR:" text, which
                // MoveSiteToServer reports as -3.
                if (ServiceCheck.IsServerActive(sourceServer.ID))
                {
                    IServiceOperations remoteObject =
                        QueryHelperFunctions.GetServerOperationsObject(sourceServer.IP);
                    using (new EvbeDex.Common.IO.Logging.RemotingTracker())
                    {
                        objSourceSize = remoteObject.GetSmarterLogFolderSize(siteID);
                    }
                    if (!objSourceSize.HasValue)
                    {
                        return "ERROR: Could not find source SmarterLog Folder";
                    }
                }
                else
                {
                    return "ERROR: Could not find source SmarterLog Folder";
                }
                RalveLia.Config.Utility.Logging.Log.Move.Add("Moving " + siteID + " - Step 4 - Source check ok");

                //Check dest
                IServiceOperations remoteObject2 = QueryHelperFunctions.GetServerOperationsObject(destServer.IP);
                string checkResult;
                using (new EvbeDex.Common.IO.Logging.RemotingTracker())
                {
                    // The destination is asked to check the target folder, built from the new path
                    // plus WebLogs and the site ID, against the source size. For example, a path
                    // of D:\Data and site 42 give D:\Data\WebLogs\42. The destination is not
                    // tested with IsServerActive first, so an unreachable destination throws into
                    // the catch below.
                    checkResult = remoteObject2.CheckDestinationForMove(MoveSmarterLogPath + "\\WebLogs\\" + siteID.ToString(),
                                                                        objSourceSize.Value);
                }
                // The reply is passed through unchanged. A destination message with neither an OK
                // nor an ERROR prefix reaches MoveSiteToServer's default branch and becomes -2.
                if (checkResult != "OK")
                {
                    return checkResult;
                }
                RalveLia.Config.Utility.Logging.Log.Move.Add("Moving " + siteID + " - Step 5 - Dest check ok");

                // The pending move is recorded on the site's settings: CurrentAction, target
                // server, target path, new log locations and destination IP. The export path and
                // URL are changed now rather than kept as pending values.
                siteSettings.CurrentAction = "Moving";
                siteSettings.MoveServerID = MoveServerID;
                siteSettings.MoveSmarterLogPath = MoveSmarterLogPath;
                siteSettings.MoveLogLocations = NewLogPaths;
                siteSettings.MoveDestIP = destServer.IP;
                siteSettings.LogFileExportPath = newLogFileExportPath;
                siteSettings.LogFileExportPathURL = newLogFileExportPathURL;
                // The settings are saved before StartMoveProcess is called. If that call throws,
                // CurrentAction stays "Moving", and later move requests for this site stop at the
                // in-progress check above.
                siteSettings.Save();
                RalveLia.Config.Utility.Logging.Log.Move.Add("Moving " + siteID + " - Step 6");

                using (new EvbeDex.Common.IO.Logging.RemotingTracker())
                {
                    // The start request goes to the destination server and carries the destination
                    // IP that was just stored. This method returns "OK: Move initiated" once the
                    // call comes back; it does not follow the move any further.
                    remoteObject2.StartMoveProcess(siteID, siteSettings.MoveDestIP);
                }
                RalveLia.Config.Utility.Logging.Log.Move.Add("Moving " + siteID + " - Step 7 - Move Started");

                ServiceCommunication.UpdateOneSite(siteID);
                RalveLia.Config.Utility.Logging.Log.Move.Add("Moving " + siteID + " - Step 8 - Site updated");
                result = "OK: Move initiated";
            }
            catch (Exception ex)
            {
                // The full exception text, stack trace included, goes to the Move log. The caller
                // only receives the message after "ERROR: ".
                RalveLia.Config.Utility.Logging.Log.Move.Add("Moving " + siteID + " - Exception: " + ex.ToString());
                result = "ERROR: " + ex.Message;
            }

            return result;
        }

        /// <summary>
        /// Creates the site-owner account for a newly saved site: a ConfigUser marked IsSiteOwner
        /// with SecurityLevel "Admin". The checks run in order: -1 for an empty user name, -2 for
        /// an empty password, -3 for an ID below 1 and -4 when no stored site has the ID. The site
        /// must therefore be saved before this method is called.
        /// </summary>
        private GenericResult addAdminUser(
            string firstName,
            string lastName,
            string userName,
            string pass,
            int siteID)
        {
            ConfigUser user = new ConfigUser();
            GenericResult gr = new GenericResult();

            // The add helpers reject empty user names and passwords with the same exact comparison
            // before calling here. From those paths, -1 and -2 cannot come back for empty strings.
            if (userName == "")
            {
                gr.Result = false;
                gr.ResultCode = -1;
                gr.Message = "Invalid Username";
                return gr;
            }
            if (pass == "")
            {
                gr.Result = false;
                gr.ResultCode = -2;
                gr.Message = "Invalid Password";
                return gr;
            }
            if (siteID < 1)
            {
                gr.Result = false;
                gr.ResultCode = -3;
                gr.Message = "Invalid Site ID";
                return gr;
            }
            if (ConfigSite.GetOne(siteID) == null)
            {
                gr.Result = false;
                gr.ResultCode = -4;
                gr.Message = "Invalid Site ID";
                return gr;
            }

            user.FirstName = firstName;
            user.LastName = lastName;
            user.UserName = userName;
            user.SiteID = siteID;
            // Only the password is trimmed: "  secret " is stored as "secret", while the user name
            // and personal names are stored as passed. A null password passes the empty check and
            // throws here, and the callers' catch turns that into -9 with rollback.
            user.Password = pass.Trim();
            user.IsSiteOwner = true;
            user.SecurityLevel = "Admin";
            user.Save();

            gr.Result = true;
            gr.ResultCode = 1;
            gr.Message = string.Empty;
            return gr;
        }

        /// <summary>
        /// Shared body of AddSite, AddSite2, AddSite3 and AddSite4. It saves in three stages,
        /// ConfigSite, owner user and ConfigSiteSettings, because the later stages need the site ID
        /// to exist. When a later stage fails, it deletes the user and, when the server is online,
        /// the site. Codes are 1 saved, -403 auth, -409 license full, -1 to -7 validation, -8 or -9
        /// owner account, -10 bad log format, -2 settings failure, and -1 for any other exception.
        /// </summary>
        private GenericResult AddSiteWithTimeZoneIndex(
            string authUserName, 
            string authPassword, 
            string soUserName, 
            string soPassword, 
            string soFirstName, 
            string soLastName, 
            int ServerID, 
            int SiteID, 
            string DomainName,
            string DomainUrl,
            string LogFormat, 
            List<ConfigLogLocation> LogLocations, 
            string SmarterLogDirectory, 
            int SmarterLogMonthsBeforeDelete, 
            string ExportPath, 
            string ExportPathURL, 
            int TimeZoneIndex)
        {
            // First create the site only to have an ID
            ConfigSite site = new ConfigSite();

            GenericResult gr = new GenericResult();

            try
            {
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (Exception e)
            {
                gr.Result = false;
                gr.ResultCode = -403;
                gr.Message = e.Message;
                return gr;
            }

            // 0 and -1 both ask AppConfigFile.GetFreeSiteID for an ID. Any other value is used as
            // given and is then checked below for being positive and unused.
            if (SiteID == 0 || SiteID == -1)
                SiteID = AppConfigFile.GetFreeSiteID();

            // The license check counts every configured site, not only those on the target server,
            // and it runs before argument validation. MaxSites -1 means no limit. With MaxSites 5
            // and 5 sites already stored, for example, the add is refused with -409.
            if (ConfigSite.GetAll().Length >= LicensingHelper.ProductLicense.MaxSites && LicensingHelper.ProductLicense.MaxSites != -1)
            {
                gr.Result = false;
                gr.ResultCode = -409;
                gr.Message = string.Format("You have reached the maximum number of sites that your license allows.  Please contact VendorCo to learn how to increase the number of sites you can run concurrently.");
                return gr;
            }
            
            try
            {

                // Validation
                if (SiteID < 1)
                {
                    gr.Result = false;
                    gr.ResultCode = -1;
                    gr.Message = "Invalid site ID";
                    return gr;
                }
                if (DomainName == "")
                {
                    gr.Result = false;
                    gr.ResultCode = -2;
                    gr.Message = "Invalid Site Name";
                    return gr;
                }
                if (ServerID < 1)
                {
                    gr.Result = false;
                    gr.ResultCode = -3;
                    gr.Message = "Invalid Server ID";
                    return gr;
                }
                if (soUserName == "")
                {
                    gr.Result = false;
                    gr.ResultCode = -4;
                    gr.Message = "Invalid Username";
                    return gr;
                }
                if (soPassword == "")
                {
                    gr.Result = false;
                    gr.ResultCode = -5;
                    gr.Message = "Invalid Password";
                    return gr;
                }
                // Server and site existence are checked last, after the cheaper argument checks.
                // -7 means the chosen ID is already taken, which can happen when the caller
                // supplies an explicit ID.
                if (ConfigServer.GetOne(ServerID) == null)
                {
                    gr.Result = false;
                    gr.ResultCode = -6;
                    gr.Message = "Server Does not Exist";
                    return gr;
                }
                if (ConfigSite.GetOne(SiteID) != null)
                {
                    gr.Result = false;
                    gr.ResultCode = -7;
                    gr.Message = "Site already exists";
                    return gr;
                }

                if (SmarterLogMonthsBeforeDelete == -1)
                {
                    SmarterLogMonthsBeforeDelete = AppConfigFile.Settings.DefaultSmarterLogFileMonths;
                }

                // Saving the bare site record at this point gives addAdminUser's -4 check
                // something to find, and it anchors the settings record saved below.
                site.ServerID = ServerID;
                site.ID = SiteID;
                site.Name = DomainName;
                site.Save();

                // Add an admin user to manage the site
                GenericResult addAdminUser_results;
                try
                {
                    // Because the user name and password were already checked above, a failure
                    // from addAdminUser here is reported as -8 with its own message. The same
                    // rollback runs as for a bad log format.
                    addAdminUser_results = addAdminUser(soFirstName, soLastName, soUserName, soPassword, SiteID);
                    if (!addAdminUser_results.Result)
                    {
                        // Cleanup before returning error
                        try
                        {
                            // Rollback is best effort, since every step has an empty catch.
                            // ConfigSite.Delete sits inside the branch for an online server, so
                            // when the server is offline the ConfigSite record saved above stays
                            // in place.
                            ConfigUser.Delete(SiteID, soUserName);
                        }
                        catch { }
                        try
                        {
                            var server = ConfigSite.GetOne(SiteID).GetServer();
                            if (ServiceCheck.IsServerActive(server.ID))
                            {
                                IServiceOperations remoteObject =
                                    QueryHelperFunctions.GetServerOperationsObject(server.IP);
                                using (new EvbeDex.Common.IO.Logging.RemotingTracker())
                                {
                                    // The service is asked to delete the site with false for the
                                    // files flag, which matches the DeleteFiles argument of the
                                    // DeleteSite web method. Any data files for the site are
                                    // therefore kept.
                                    remoteObject.DeleteSite(SiteID, false);
                                }
                                ConfigSite.Delete(SiteID);
                            }
                        }
                        catch
                        { }
                        gr.Result = false;
                        gr.ResultCode = -8;
                        gr.Message = addAdminUser_results.Message;
                        return gr;
                    }
                }
                catch (Exception e)
                {
                    // Cleanup before returning error
                    try
                    {
                        // On this exception path there is no ConfigUser.Delete call, unlike the -8
                        // path above. Only the site removal is attempted.
                        var server = ConfigSite.GetOne(SiteID).GetServer();
                        if (ServiceCheck.IsServerActive(server.ID))
                        {
                            IServiceOperations remoteObject =
                                QueryHelperFunctions.GetServerOperationsObject(server.IP);
                            using (new EvbeDex.Common.IO.Logging.RemotingTracker())
                            {
                                remoteObject.DeleteSite(SiteID, false);
                            }
                            ConfigSite.Delete(SiteID);
                        }
                    }
                    catch
                    { }
                    gr.Result = false;
                    gr.ResultCode = -9;
                    gr.Message = "An error occurred while adding the admin account. " + e.Message;
                    return gr;
                }


                // Now that the site is saved, we can finish configuring it
                try
                {
                    // A fresh ConfigSiteSettings is built here rather than loaded. The FTP helper,
                    // by contrast, first tries site.GetSiteSettings().
                    ConfigSiteSettings siteSettings = new ConfigSiteSettings();
                    siteSettings.ServerID = site.ServerID;
                    siteSettings.SiteID = site.ID;
                    // LogFormat is trimmed and matched without regard to case, then stored in its
                    // canonical spelling: " w3cex " becomes "W3Cex". A null LogFormat throws at
                    // Trim and ends in the catch below with -2 and rollback.
                    switch (LogFormat.Trim().ToLowerInvariant())
                    {
                        case "apacheclf":
                            siteSettings.LogFileFormat = "ApacheCLF";
                            break;
                        case "apachencsaex":
                            siteSettings.LogFileFormat = "ApacheNCSAEx";
                            break;
                        case "iplanetclf":
                            siteSettings.LogFileFormat = "IPlanetCLF";
                            break;
                        case "clf":
                            siteSettings.LogFileFormat = "CLF";
                            break;
                        case "w3cex":
                            siteSettings.LogFileFormat = "W3Cex";
                            break;
                        case "ncsa":
                            siteSettings.LogFileFormat = "NCSA";
                            break;
                        case "iis":
                            siteSettings.LogFileFormat = "IIS";
                            break;
                    }
                    // The switch leaves LogFileFormat untouched for any name it does not match.
                    // Unless that starting value is one of the seven accepted names, this test
                    // fails and the site is rolled back with -10.
                    if (siteSettings.LogFileFormat != "W3Cex" && siteSettings.LogFileFormat != "NCSA" && siteSettings.LogFileFormat != "IIS" && siteSettings.LogFileFormat != "CLF" && siteSettings.LogFileFormat != "ApacheCLF" && siteSettings.LogFileFormat != "ApacheNCSAEx" && siteSettings.LogFileFormat != "IPlanetCLF")
                    {
                        // Cleanup before returning error
                        try
                        {
                            ConfigUser.Delete(SiteID, soUserName);
                        }
                        catch { }
                        try
                        {
                            var server = ConfigSite.GetOne(SiteID).GetServer();
                            if (ServiceCheck.IsServerActive(server.ID))
                            {
                                IServiceOperations remoteObject =
                                    QueryHelperFunctions.GetServerOperationsObject(server.IP);
                                using (new EvbeDex.Common.IO.Logging.RemotingTracker())
                                {
                                    remoteObject.DeleteSite(SiteID, false);
                                }
                                ConfigSite.Delete(SiteID);
                            }
                        }
                        catch
                        { }
                        gr.Result = false;
                        gr.ResultCode = -10;
                        gr.Message = "Invalid log file format.";
                        return gr;
                    }
                    siteSettings.DomainName = DomainName;
                    DomainUrl = DomainUrl.StartsWithInvariant("http") ? DomainUrl : "http://" + DomainUrl;
                    siteSettings.DomainUrl = DomainUrl;
                    siteSettings.LogLocations = LogLocations;
                    siteSettings.SmarterLogPath = SmarterLogDirectory;
                    siteSettings.SmarterLogMaxMonths = SmarterLogMonthsBeforeDelete;
                    siteSettings.LogFileExportPath = ExportPath;
                    siteSettings.LogFileExportPathURL = ExportPathURL;
                    siteSettings.TimeZoneIndex = TimeZoneIndex;
                    // Tuning starts from ConfigSiteTuning.GetConfigDefaults and is tagged with the
                    // new site ID. After the save it is pushed to the service with SetSiteTuning.
                    siteSettings.siteTuning = ConfigSiteTuning.GetConfigDefaults;
                    siteSettings.siteTuning.siteId = siteSettings.SiteID;

                    // Make sure FTP settings are going to be disabled
                    siteSettings.FtpSettings.Enabled = false;
                    siteSettings.FtpSettings.Server = string.Empty;
                    // FTP is reset to disabled defaults: port 21, user "Anonymous", interval 24
                    // and every other string empty. SetLogLocationDetails and SetLocalLogDetails
                    // write the same values, so a change to these defaults belongs in all three
                    // places.
                    siteSettings.FtpSettings.Port = 21;
                    siteSettings.FtpSettings.Username = "Anonymous";
                    siteSettings.FtpSettings.Password = string.Empty;
                    siteSettings.FtpSettings.Interval = 24;
                    siteSettings.FtpSettings.Directory = string.Empty;
                    siteSettings.FtpSettings.ProxyType = string.Empty;
                    siteSettings.FtpSettings.ProxyAddress = string.Empty;
                    siteSettings.FtpSettings.ProxyPort = 0;
                    siteSettings.FtpSettings.ProxyUsername = string.Empty;
                    siteSettings.FtpSettings.ProxyPassword = string.Empty;

                    siteSettings.Save();

                    // Try to update RalveLiaService
                    try
                    {
                        // Both service calls share one try block with an empty catch. If
                        // UpdateOneSite throws, SetSiteTuning is skipped, yet the result is still
                        // success because the configuration is already saved.
                        ServiceCommunication.UpdateOneSite(siteSettings.SiteID);
                        ServiceCommunication.SetSiteTuning(siteSettings.siteTuning);
                    }
                    catch { }

                    gr.Result = true;
                    gr.ResultCode = 1;
                    // The success message carries the final ID, for example "Saved Site 42".
                    // Because the result has no ID field, this text is the only place where a
                    // caller who passed 0 or -1 can read the assigned ID.
                    gr.Message = string.Format("Saved Site {0}", siteSettings.SiteID);
                    return gr;
                }
                catch (Exception e)
                {
                    try
                    {
                        ConfigUser.Delete(SiteID, soUserName);
                    }
                    catch { }
                    try
                    {
                        var server = ConfigSite.GetOne(SiteID).GetServer();
                        if (ServiceCheck.IsServerActive(server.ID))
                        {
                            IServiceOperations remoteObject =
                                QueryHelperFunctions.GetServerOperationsObject(server.IP);
                            using (new EvbeDex.Common.IO.Logging.RemotingTracker())
                            {
                                remoteObject.DeleteSite(SiteID, false);
                            }
                            ConfigSite.Delete(SiteID);
                        }
                    }
                    catch
                    { }
                    gr.Result = false;
                    gr.ResultCode = -2;
                    // Appending e itself rather than e.Message puts the exception's ToString text,
                    // type and stack trace included, into Message.
                    gr.Message = "An error occurred while saving the site settings. " + e;
                    return gr;
                }
            }
            catch (Exception e)
            {
                gr.Result = false;
                gr.ResultCode = -1;
                gr.Message = "An error occurred while saving the site.  " + e.Message;
                return gr;
            }
        }

        /// <summary>
        /// FTP counterpart of AddSiteWithTimeZoneIndex. It uses the same staged saves, validation
        /// order, rollback and result codes, with two differences: its success Message is empty,
        /// and it sets up no site tuning.
        /// </summary>
        private GenericResult AddSiteWithFtpWithTimeZoneIndex(
            string authUserName, 
            string authPassword,
            string soUserName, 
            string soPassword, 
            string soFirstName, 
            string soLastName, 
            int ServerID, 
            int SiteID, 
            string DomainName, 
            string LogFormat, 
            string LogWildcard, 
            int LogDaysBeforeDelete, 
            string SmarterLogDirectory, 
            int SmarterLogMonthsBeforeDelete, 
            string ExportPath, 
            string ExportPathURL, 
            int TimeZoneIndex, 
            string Directory, 
            string ProxyType, 
            string ProxyAddress, 
            int ProxyPort, 
            string ProxyUserName, 
            string ProxyPassword, 
            string Server, 
            int Port, 
            string Username, 
            string Password, 
            int IntervalHours)
        {
            // First create the site only to have an ID
            ConfigSite site = new ConfigSite();

            GenericResult gr = new GenericResult();

            try
            {
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (Exception e)
            {
                gr.Result = false;
                gr.ResultCode = -403;
                gr.Message = e.Message;
                return gr;
            }

            // As in the local variant, 0 and -1 ask for a free ID, and the license limit is
            // checked against every configured site before validation runs.
            if (SiteID == 0 || SiteID == -1)
                SiteID = AppConfigFile.GetFreeSiteID();

            if (ConfigSite.GetAll().Length >= LicensingHelper.ProductLicense.MaxSites && LicensingHelper.ProductLicense.MaxSites != -1)
            {
                gr.Result = false;
                gr.ResultCode = -409;
                gr.Message = string.Format("You have reached the maximum number of sites that your license allows.  Please contact VendorCo to learn how to increase the number of sites you can run concurrently.");
                return gr;
            }
            
            try
            {

                // Validation
                if (SiteID < 1)
                {
                    gr.Result = false;
                    gr.ResultCode = -1;
                    gr.Message = "Invalid site ID";
                    return gr;
                }
                if (DomainName == "")
                {
                    gr.Result = false;
                    gr.ResultCode = -2;
                    gr.Message = "Invalid Site Name";
                    return gr;
                }
                if (ServerID < 1)
                {
                    gr.Result = false;
                    gr.ResultCode = -3;
                    gr.Message = "Invalid Server ID";
                    return gr;
                }
                if (soUserName == "")
                {
                    gr.Result = false;
                    gr.ResultCode = -4;
                    gr.Message = "Invalid Username";
                    return gr;
                }
                if (soPassword == "")
                {
                    gr.Result = false;
                    gr.ResultCode = -5;
                    gr.Message = "Invalid Password";
                    return gr;
                }
                if (ConfigServer.GetOne(ServerID) == null)
                {
                    gr.Result = false;
                    gr.ResultCode = -6;
                    gr.Message = "Server Does not Exist";
                    return gr;
                }
                if (ConfigSite.GetOne(SiteID) != null)
                {
                    gr.Result = false;
                    gr.ResultCode = -7;
                    gr.Message = "Site already exists";
                    return gr;
                }

                if (LogDaysBeforeDelete == -1)
                {
                    LogDaysBeforeDelete = AppConfigFile.Settings.DefaultLogFileDays;
                }
                if (SmarterLogMonthsBeforeDelete == -1)
                {
                    SmarterLogMonthsBeforeDelete = AppConfigFile.Settings.DefaultSmarterLogFileMonths;
                }

                site.ServerID = ServerID;
                site.ID = SiteID;
                site.Name = DomainName;
                site.Save();

                // Add an admin user to manage the site
                GenericResult addAdminUser_results;
                try
                {
                    addAdminUser_results = addAdminUser(soFirstName, soLastName, soUserName, soPassword, SiteID);
                    if (!addAdminUser_results.Result)
                    {
                        // Cleanup before returning error
                        try
                        {
                            ConfigUser.Delete(SiteID, soUserName);
                        }
                        catch { }
                        try
                        {
                            var server = ConfigSite.GetOne(SiteID).GetServer();
                            if (ServiceCheck.IsServerActive(server.ID))
                            {
                                IServiceOperations remoteObject =
                                    QueryHelperFunctions.GetServerOperationsObject(server.IP);
                                using (new EvbeDex.Common.IO.Logging.RemotingTracker())
                                {
                                    remoteObject.DeleteSite(SiteID, false);
                                }
                                ConfigSite.Delete(SiteID);
                            }
                        }
                        catch
                        { }
                        gr.Result = false;
                        gr.ResultCode = -8;
                        gr.Message = addAdminUser_results.Message;
                        return gr;
                    }
                }
                catch (Exception e)
                {
                    try
                    {
                        var server = ConfigSite.GetOne(SiteID).GetServer();
                        if (ServiceCheck.IsServerActive(server.ID))
                        {
                            IServiceOperations remoteObject =
                                QueryHelperFunctions.GetServerOperationsObject(server.IP);
                            using (new EvbeDex.Common.IO.Logging.RemotingTracker())
                            {
                                remoteObject.DeleteSite(SiteID, false);
                            }
                            ConfigSite.Delete(SiteID);
                        }
                    }
                    catch
                    { }
                    gr.Result = false;
                    gr.ResultCode = -9;
                    gr.Message = "An error occurred while adding the admin account. " + e.Message;
                    return gr;
                }


                // Now that the site is saved, we can finish configuring it
                try
                {
                    // Settings already stored under this ID are loaded and overwritten field by
                    // field. A new object is created only when GetSiteSettings returns null.
                    ConfigSiteSettings siteSettings = site.GetSiteSettings();
                    if (siteSettings == null)
                    {
                        siteSettings = new ConfigSiteSettings();
                    }
                    siteSettings.ServerID = site.ServerID;
                    siteSettings.SiteID = site.ID;
                    switch (LogFormat.Trim().ToLowerInvariant())
                    {
                        case "apacheclf":
                            siteSettings.LogFileFormat = "ApacheCLF";
                            break;
                        case "apachencsaex":
                            siteSettings.LogFileFormat = "ApacheNCSAEx";
                            break;
                        case "iplanetclf":
                            siteSettings.LogFileFormat = "IPlanetCLF";
                            break;
                        case "clf":
                            siteSettings.LogFileFormat = "CLF";
                            break;
                        case "w3cex":
                            siteSettings.LogFileFormat = "W3Cex";
                            break;
                        case "ncsa":
                            siteSettings.LogFileFormat = "NCSA";
                            break;
                        case "iis":
                            siteSettings.LogFileFormat = "IIS";
                            break;
                    }
                    if (siteSettings.LogFileFormat != "W3Cex" && siteSettings.LogFileFormat != "NCSA" && siteSettings.LogFileFormat != "IIS" && siteSettings.LogFileFormat != "CLF" && siteSettings.LogFileFormat != "ApacheCLF" && siteSettings.LogFileFormat != "ApacheNCSAEx" && siteSettings.LogFileFormat != "IPlanetCLF")
                    {
                        // Cleanup before returning error
                        try
                        {
                            ConfigUser.Delete(SiteID, soUserName);
                        }
                        catch { }
                        try
                        {
                            var server = ConfigSite.GetOne(SiteID).GetServer();
                            if (ServiceCheck.IsServerActive(server.ID))
                            {
                                IServiceOperations remoteObject =
                                    QueryHelperFunctions.GetServerOperationsObject(server.IP);
                                using (new EvbeDex.Common.IO.Logging.RemotingTracker())
                                {
                                    remoteObject.DeleteSite(SiteID, false);
                                }
                                ConfigSite.Delete(SiteID);
                            }
                        }
                        catch
                        { }
                        gr.Result = false;
                        gr.ResultCode = -10;
                        gr.Message = "Invalid log file format.";
                        return gr;
                    }
                    siteSettings.DomainName = DomainName;
                    // Local log locations are set to an empty list. The proxy values below are
                    // stored as passed, without the proxy type check that SetFTPLogDetails
                    // applies.
                    siteSettings.LogLocations = new List<ConfigLogLocation>();
                    siteSettings.SmarterLogPath = SmarterLogDirectory;
                    siteSettings.SmarterLogMaxMonths = SmarterLogMonthsBeforeDelete;
                    siteSettings.LogFileExportPath = ExportPath;
                    siteSettings.LogFileExportPathURL = ExportPathURL;
                    siteSettings.TimeZoneIndex = TimeZoneIndex;
                    siteSettings.FtpSettings.Enabled = true;
                    siteSettings.FtpSettings.Server = Server;
                    siteSettings.FtpSettings.Port = Port;
                    siteSettings.FtpSettings.Username = Username;
                    siteSettings.FtpSettings.Password = Password;
                    siteSettings.FtpSettings.Interval = IntervalHours;
                    siteSettings.FtpSettings.Directory = Directory;
                    siteSettings.FtpSettings.ProxyType = ProxyType;
                    siteSettings.FtpSettings.ProxyAddress = ProxyAddress;
                    siteSettings.FtpSettings.ProxyPort = ProxyPort;
                    siteSettings.FtpSettings.ProxyUsername = ProxyUserName;
                    siteSettings.FtpSettings.ProxyPassword = ProxyPassword;
                    // The wildcard comes from the caller, while LogMaxDays is fixed at 1, the
                    // value every FTP writer in this class stores.
                    siteSettings.FtpSettings.LogFileWildcard = LogWildcard;
                    siteSettings.FtpSettings.LogMaxDays = 1;
                    siteSettings.Save();

                    // Try to update RalveLiaService
                    try
                    {
                        // Only UpdateOneSite is called here, and its failure is ignored. There is
                        // no SetSiteTuning call on this path.
                        ServiceCommunication.UpdateOneSite(siteSettings.SiteID);
                    }
                    catch { }

                    gr.Result = true;
                    gr.ResultCode = 1;
                    gr.Message = string.Empty;
                    return gr;
                }
                catch (Exception e)
                {
                    try
                    {
                        ConfigUser.Delete(SiteID, soUserName);
                    }
                    catch { }
                    try
                    {
                        var server = ConfigSite.GetOne(SiteID).GetServer();
                        if (ServiceCheck.IsServerActive(server.ID))
                        {
                            IServiceOperations remoteObject =
                                QueryHelperFunctions.GetServerOperationsObject(server.IP);
                            using (new EvbeDex.Common.IO.Logging.RemotingTracker())
                            {
                                remoteObject.DeleteSite(SiteID, false);
                            }
                            ConfigSite.Delete(SiteID);
                        }
                    }
                    catch
                    { }
                    gr.Result = false;
                    gr.ResultCode = -2;
                    gr.Message = "An error occurred while saving the site settings. " + e;
                    return gr;
                }
            }
            catch (Exception e)
            {
                gr.Result = false;
                gr.ResultCode = -1;
                gr.Message = "An error occurred while saving the site.  " + e.Message;
                return gr;
            }
        }
        #endregion

        #region Old Functions left for support
        #region Old public functions
        [Obsolete("This function is now obsolete and has been replaced with the function AddSite4.")]
        [WebMethod]
        public GenericResult AddSite(
            string authUserName,
            string authPassword,
            string soUserName,
            string soPassword,
            string soFirstName,
            string soLastName,
            int ServerID,
            int SiteID,
            string DomainName,
            string LogDirectory,
            string LogFormat,
            string LogWildcard,
            int LogDaysBeforeDelete,
            string SmarterLogDirectory,
            int SmarterLogMonthsBeforeDelete,
            string ExportPath,
            string ExportPathURL,
            int TimeZoneID)
        {
            int iTimeZoneIndex = TimeZoneList.ConvertOldTimeZoneIDToNewID(TimeZoneID);

            // -1 days means the installation default DefaultLogFileDays: with a default of 30,
            // MaxDays is stored as 30. Zero is stored as 0. No LocationGuid is set here, unlike in
            // AddSite4.
            var logLocation = new ConfigLogLocation
                              {
                                  FilePath = LogDirectory,
                                  FileWildcard = LogWildcard,
                                  MaxDays = LogDaysBeforeDelete == -1
                                                ? AppConfigFile.Settings.DefaultLogFileDays
                                                : LogDaysBeforeDelete
                              };
            List<ConfigLogLocation> logs = new List<ConfigLogLocation>() { logLocation };

            return AddSiteWithTimeZoneIndex(authUserName, authPassword, soUserName, soPassword, soFirstName, soLastName, ServerID, SiteID, DomainName, "", LogFormat, logs, SmarterLogDirectory, SmarterLogMonthsBeforeDelete, ExportPath, ExportPathURL, iTimeZoneIndex);
        }

        /// <summary>
        /// Same as AddSite, except that TimeZoneIndex is already in the new form and is passed on
        /// unconverted.
        /// </summary>
        [Obsolete("This function is now obsolete and has been replaced with the function AddSite4.")]
        [WebMethod]
        public GenericResult AddSite2(
            string authUserName,
            string authPassword,
            string soUserName,
            string soPassword,
            string soFirstName,
            string soLastName,
            int ServerID,
            int SiteID,
            string DomainName,
            string LogDirectory,
            string LogFormat,
            string LogWildcard,
            int LogDaysBeforeDelete,
            string SmarterLogDirectory,
            int SmarterLogMonthsBeforeDelete,
            string ExportPath,
            string ExportPathURL,
            int TimeZoneIndex)
        {
            var logLocation = new ConfigLogLocation
            {
                FilePath = LogDirectory,
                FileWildcard = LogWildcard,
                MaxDays = LogDaysBeforeDelete == -1
                              ? AppConfigFile.Settings.DefaultLogFileDays
                              : LogDaysBeforeDelete
            };
            List<ConfigLogLocation> logs = new List<ConfigLogLocation>() { logLocation };
            return AddSiteWithTimeZoneIndex(authUserName, authPassword, soUserName, soPassword, soFirstName, soLastName, ServerID, SiteID, DomainName, "", LogFormat, logs, SmarterLogDirectory, SmarterLogMonthsBeforeDelete, ExportPath, ExportPathURL, TimeZoneIndex);
        }

        /// <summary>
        /// Passes the caller's log location list through as is, with an empty DomainUrl. Unlike
        /// AddSite4, it does not give a LocationGuid to entries that lack one.
        /// </summary>
        [Obsolete("This function is now obsolete and has been replaced with the function AddSite4.")]
        [WebMethod]
        public GenericResult AddSite3(
            string authUserName,
            string authPassword, 
            string soUserName, 
            string soPassword, 
            string soFirstName, 
            string soLastName, 
            int ServerID, 
            int SiteID, 
            string DomainName,
            string LogFormat, 
            List<ConfigLogLocation> LogLocations,
            string SmarterLogDirectory, 
            int SmarterLogMonthsBeforeDelete, 
            string ExportPath, 
            string ExportPathURL, 
            int TimeZoneIndex)
        {
            return AddSiteWithTimeZoneIndex(authUserName, authPassword, soUserName, soPassword, soFirstName, soLastName, ServerID, SiteID, DomainName, "", LogFormat, LogLocations, SmarterLogDirectory, SmarterLogMonthsBeforeDelete, ExportPath, ExportPathURL, TimeZoneIndex);
        }

        /// <summary>
        /// Identical to AddSiteWithFTP2, apart from converting an old time zone ID through
        /// TimeZoneList before forwarding.
        /// </summary>
        [Obsolete("This function is now obsolete and has been replaced with the function AddSiteWithFTP2.")]
        [WebMethod]
        public GenericResult AddSiteWithFTP(
            string authUserName,
            string authPassword,
            string soUserName, 
            string soPassword, 
            string soFirstName, 
            string soLastName, 
            int ServerID, 
            int SiteID, 
            string DomainName, 
            string LogFormat, 
            string LogWildcard, 
            int LogDaysBeforeDelete, 
            string SmarterLogDirectory, 
            int SmarterLogMonthsBeforeDelete, 
            string ExportPath, 
            string ExportPathURL, 
            int TimeZoneID, 
            string Directory, 
            string ProxyType, 
            string ProxyAddress, 
            int ProxyPort, 
            string ProxyUserName, 
            string ProxyPassword, 
            string Server, 
            int Port,
            string Username, 
            string Password, 
            int IntervalHours)
        {
            int iTimeZoneIndex = TimeZoneList.ConvertOldTimeZoneIDToNewID(TimeZoneID);
            return AddSiteWithFtpWithTimeZoneIndex(authUserName, authPassword, soUserName, soPassword, soFirstName, soLastName, ServerID, SiteID, DomainName, LogFormat, LogWildcard, LogDaysBeforeDelete, SmarterLogDirectory, SmarterLogMonthsBeforeDelete, ExportPath, ExportPathURL, iTimeZoneIndex, Directory, ProxyType, ProxyAddress, ProxyPort, ProxyUserName, ProxyPassword, Server, Port, Username, Password, IntervalHours);
        }

        /// <summary>
        /// Flat predecessor of GetAllSites2. It reports only the first log location of each site
        /// and leaves out the FTP wildcard and max-days values. Its result codes and IncludeDetails
        /// behaviour match the newer method.
        /// </summary>
        [Obsolete("This function is now obsolete and has been replaced with the function GetAllSites2.")]
        [WebMethod]
        public SiteInfoArrayResult GetAllSites(
            string authUserName,
            string authPassword,
            bool IncludeDetails)
        {
            SiteInfoArrayResult gr = new SiteInfoArrayResult();
            List<SiteInfo> siteList = new List<SiteInfo>();
            try
            {
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (Exception e)
            {
                gr.Result = false;
                gr.ResultCode = -403;
                gr.Message = e.Message;
                return gr;
            }
            try
            {
                foreach (ConfigSite site in ConfigSite.GetAll())
                {
                    SiteInfo s = new SiteInfo();
                    if (IncludeDetails)
                    {
                        var siteSettings = ConfigSiteSettings.GetOne(site.ID);
                        var ftpConfig = siteSettings.FtpSettings;
                        // With no log locations, LogDaysBeforeDelete falls back to 0 and the
                        // directory and wildcard to empty strings. Locations after the first are
                        // not reported. A null LogLocations list throws at Count, and the catch
                        // reports -1.
                        var logLoc = siteSettings.LogLocations.Count > 0 ? siteSettings.LogLocations[0] : null; ;

                        s.ExportPath = siteSettings.LogFileExportPath;
                        s.ExportPathURL = siteSettings.LogFileExportPathURL;
                        s.LogDaysBeforeDelete = logLoc == null ? 0 : logLoc.MaxDays;
                        s.LogDirectory = logLoc == null ? "" : logLoc.FilePath;
                        s.LogFormat = siteSettings.LogFileFormat;
                        s.LogWildcard = logLoc == null ? "" : logLoc.FileWildcard;
                        s.SmarterLogDirectory = siteSettings.SmarterLogPath;
                        s.SmarterLogMonthsBeforeDelete = siteSettings.SmarterLogMaxMonths;
                        s.TimeZoneIndex = siteSettings.TimeZoneIndex;
                        s.SiteStatus = siteSettings.CurrentAction;
                        s.ftp_Enabled = ftpConfig.Enabled;
                        s.ftp_Server = ftpConfig.Server;
                        s.ftp_port = ftpConfig.Port;
                        s.ftp_Username = ftpConfig.Username;
                        s.ftp_Password = ftpConfig.Password;
                        s.ftp_Directory = ftpConfig.Directory;
                        s.ftp_Interval = ftpConfig.Interval;
                        s.ftp_ProxyAddress = ftpConfig.ProxyAddress;
                        s.ftp_ProxyPassword = ftpConfig.ProxyPassword;
                        s.ftp_ProxyPort = ftpConfig.ProxyPort;
                        s.ftp_ProxyType = ftpConfig.ProxyType;
                        s.ftp_ProxyUsername = ftpConfig.ProxyUsername;
                    }
                    s.ServerID = site.ServerID;
                    s.SiteID = site.ID;
                    s.DomainName = site.Name;
                    siteList.Add(s);
                }
                gr.Result = true;
                gr.ResultCode = 1;
                gr.Message = string.Empty;
                gr.Sites = siteList.ToArray();
                return gr;
            }
            catch (Exception e)
            {
                gr.Result = false;
                gr.ResultCode = -1;
                gr.Message = "An error occurred while getting the sites. " + e.Message;
                return gr;
            }
        }

        /// <summary>
        /// Single-site form of the flat reader. It reports the first log location only, and an
        /// unknown ID ends in the catch with -1.
        /// </summary>
        [Obsolete("This function is now obsolete and has been replaced with the function GetSite2.")]
        [WebMethod]
        public SiteInfoResult GetSite(
            string authUserName,
            string authPassword,
            int SiteID)
        {
            SiteInfoResult gr = new SiteInfoResult();
            try
            {
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (Exception e)
            {
                gr.Result = false;
                gr.ResultCode = -403;
                gr.Message = e.Message;
                return gr;
            }
            try
            {
                ConfigSite site = ConfigSite.GetOne(SiteID);
                var siteSettings = ConfigSiteSettings.GetOne(SiteID);
                var ftpConfig = siteSettings.FtpSettings;
                var logLoc = siteSettings.LogLocations.Count > 0 ? siteSettings.LogLocations[0] : null; ;

                // s is declared without new, so C# requires every field to be assigned before
                // gr.Site = s copies it. All 25 fields of SiteInfo are assigned below, and a field
                // added to SiteInfo must be assigned here too or this method stops compiling.
                SiteInfo s;
                s.ExportPath = siteSettings.LogFileExportPath;
                s.ExportPathURL = siteSettings.LogFileExportPathURL;
                s.LogDaysBeforeDelete = logLoc == null ? 0 : logLoc.MaxDays;
                s.LogDirectory = logLoc == null ? "" : logLoc.FilePath;
                s.LogFormat = siteSettings.LogFileFormat;
                s.LogWildcard = logLoc == null ? "" : logLoc.FileWildcard;
                s.SmarterLogDirectory = siteSettings.SmarterLogPath;
                s.SmarterLogMonthsBeforeDelete = siteSettings.SmarterLogMaxMonths;
                s.TimeZoneIndex = siteSettings.TimeZoneIndex;
                s.ServerID = site.ServerID;
                s.SiteID = site.ID;
                s.DomainName = site.Name;
                s.SiteStatus = siteSettings.CurrentAction;
                s.ftp_Enabled = ftpConfig.Enabled;
                s.ftp_Server = ftpConfig.Server;
                s.ftp_port = ftpConfig.Port;
                s.ftp_Username = ftpConfig.Username;
                s.ftp_Password = ftpConfig.Password;
                s.ftp_Directory = ftpConfig.Directory;
                s.ftp_Interval = ftpConfig.Interval;
                s.ftp_ProxyAddress = ftpConfig.ProxyAddress;
                s.ftp_ProxyPassword = ftpConfig.ProxyPassword;
                s.ftp_ProxyPort = ftpConfig.ProxyPort;
                s.ftp_ProxyType = ftpConfig.ProxyType;
                s.ftp_ProxyUsername = ftpConfig.ProxyUsername;
                gr.Result = true;
                gr.ResultCode = 1;
                gr.Message = string.Empty;
                gr.Site = s;
                return gr;
            }
            catch (Exception e)
            {
                gr.Result = false;
                gr.ResultCode = -1;
                gr.Message = "An error occurred while getting the site. " + e.Message;
                return gr;
            }
        }

        /// <summary>
        /// Same mapping as GetAllSites, limited to the sites that ConfigSite.GetAllForServer
        /// returns for ServerID.
        /// </summary>
        [Obsolete("This function is now obsolete and has been replaced with the function GetSitesForServer2.")]
        [WebMethod]
        public SiteInfoArrayResult GetSitesForServer(
            string authUserName,
            string authPassword,
            int ServerID,
            bool IncludeDetails)
        {
            SiteInfoArrayResult gr = new SiteInfoArrayResult();
            List<SiteInfo> siteList = new List<SiteInfo>();
            try
            {
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (Exception e)
            {
                gr.Result = false;
                gr.ResultCode = -403;
                gr.Message = e.Message;
                return gr;
            }
            try
            {
                foreach (ConfigSite site in ConfigSite.GetAllForServer(ServerID))
                {
                    SiteInfo s = new SiteInfo();
                    if (IncludeDetails)
                    {
                        var siteSettings = ConfigSiteSettings.GetOne(site.ID);
                        var ftpConfig = siteSettings.FtpSettings;
                        // When LogLocations is empty, the three log fields fall back to 0 and
                        // empty strings, as in GetAllSites.
                        var logLoc = siteSettings.LogLocations.Count > 0 ? siteSettings.LogLocations[0] : null; ;

                        s.ExportPath = siteSettings.LogFileExportPath;
                        s.ExportPathURL = siteSettings.LogFileExportPathURL;
                        s.LogDaysBeforeDelete = logLoc == null ? 0 : logLoc.MaxDays; ;
                        s.LogDirectory = logLoc == null ? "" : logLoc.FilePath; ;
                        s.LogFormat = siteSettings.LogFileFormat;
                        s.LogWildcard = logLoc == null ? "" : logLoc.FileWildcard; ;
                        s.SmarterLogDirectory = siteSettings.SmarterLogPath;
                        s.SmarterLogMonthsBeforeDelete = siteSettings.SmarterLogMaxMonths;
                        s.TimeZoneIndex = siteSettings.TimeZoneIndex;
                        s.SiteStatus = siteSettings.CurrentAction;
                        s.ftp_Enabled = ftpConfig.Enabled;
                        s.ftp_Server = ftpConfig.Server;
                        s.ftp_port = ftpConfig.Port;
                        s.ftp_Username = ftpConfig.Username;
                        s.ftp_Password = ftpConfig.Password;
                        s.ftp_Directory = ftpConfig.Directory;
                        s.ftp_Interval = ftpConfig.Interval;
                        s.ftp_ProxyAddress = ftpConfig.ProxyAddress;
                        s.ftp_ProxyPassword = ftpConfig.ProxyPassword;
                        s.ftp_ProxyPort = ftpConfig.ProxyPort;
                        s.ftp_ProxyType = ftpConfig.ProxyType;
                        s.ftp_ProxyUsername = ftpConfig.ProxyUsername;
                    }
                    s.ServerID = site.ServerID;
                    s.SiteID = site.ID;
                    s.DomainName = site.Name;
                    siteList.Add(s);
                }
                gr.Result = true;
                gr.ResultCode = 1;
                gr.Message = string.Empty;
                gr.Sites = siteList.ToArray();
                return gr;
            }
            catch (Exception e)
            {
                gr.Result = false;
                gr.ResultCode = -1;
                gr.Message = "An error occurred while getting the sites. " + e.Message;
                return gr;
            }
        }

        /// <summary>
        /// Takes one destination log directory instead of a list and forwards to MoveSiteToServer,
        /// so it has the same result codes as MoveSite2.
        /// </summary>
        [Obsolete("This function is now obsolete and has been replaced with the function MoveSite2.")]
        [WebMethod]
        public GenericResult MoveSite(
            string authUserName,
            string authPassword,
            int SiteID,
            int DestServerID,
            string DestSmarterLogPath,
            string DestLogFilePath,
            string DestExportPath,
            string DestExportPathURL,
            bool CopyFiles)
        {
            // The single location always gets wildcard "*.log" and MaxDays 0, whatever the site
            // had before. Because the list is never empty, a configuration-only move always
            // replaces all of the site's locations with this one entry.
            var destLocation = new ConfigLogLocation
            {
                FilePath = DestLogFilePath,
                FileWildcard = "*.log",
                MaxDays = 0
            };
            List<ConfigLogLocation> destLogLocations = new List<ConfigLogLocation>() { destLocation };
            return MoveSiteToServer(authUserName, authPassword, SiteID, DestServerID, DestSmarterLogPath, destLogLocations, DestExportPath, DestExportPathURL, CopyFiles);
        }


        /// <summary>
        /// Takes one log directory and an old-style time zone ID. It converts the ID through
        /// TimeZoneList and wraps the directory in a one-item list, so every existing location of
        /// the site is replaced by this one.
        /// </summary>
        [Obsolete("This function is now obsolete and has been replaced with the function UpdateSite3.")]
        [WebMethod]
        public GenericResult UpdateSite(
            string authUserName,
            string authPassword,
            int SiteID,
            string DomainName,
            string LogDirectory,
            string LogFormat,
            string LogWildcard,
            int LogDaysBeforeDelete,
            string SmarterLogDirectory,
            int SmarterLogMonthsBeforeDelete,
            string ExportPath,
            string ExportPathURL,
            int TimeZoneID)
        {
            int iTimeZoneIndex = TimeZoneList.ConvertOldTimeZoneIDToNewID(TimeZoneID);
            var logLocation = new ConfigLogLocation
            {
                FilePath = LogDirectory,
                FileWildcard = LogWildcard,
                MaxDays = LogDaysBeforeDelete == -1
                              ? AppConfigFile.Settings.DefaultLogFileDays
                              : LogDaysBeforeDelete
            };
            List<ConfigLogLocation> logs = new List<ConfigLogLocation>() { logLocation };

            return UpdateSiteWithTimeZoneIndex(authUserName, authPassword, SiteID, DomainName, LogFormat, logs, SmarterLogDirectory, SmarterLogMonthsBeforeDelete, ExportPath, ExportPathURL, iTimeZoneIndex);
        }


        /// <summary>
        /// Same as UpdateSite, except that TimeZoneIndex is already in the new form. A
        /// LogDaysBeforeDelete of -1 maps to DefaultLogFileDays.
        /// </summary>
        [Obsolete("This function is now obsolete and has been replaced with the function UpdateSite3.")]
        [WebMethod]
        public GenericResult UpdateSite2(
            string authUserName,
            string authPassword,
            int SiteID,
            string DomainName,
            string LogDirectory,
            string LogFormat,
            string LogWildcard,
            int LogDaysBeforeDelete,
            string SmarterLogDirectory,
            int SmarterLogMonthsBeforeDelete,
            string ExportPath,
            string ExportPathURL,
            int TimeZoneIndex)
        {
            var logLocation = new ConfigLogLocation
            {
                FilePath = LogDirectory,
                FileWildcard = LogWildcard,
                MaxDays = LogDaysBeforeDelete == -1
                              ? AppConfigFile.Settings.DefaultLogFileDays
                              : LogDaysBeforeDelete
            };
            List<ConfigLogLocation> logs = new List<ConfigLogLocation>();
            logs.Add(logLocation);
            return UpdateSiteWithTimeZoneIndex(authUserName, authPassword, SiteID, DomainName, LogFormat, logs, SmarterLogDirectory, SmarterLogMonthsBeforeDelete, ExportPath, ExportPathURL, TimeZoneIndex);
        }

        /// <summary>
        /// Current update operation, with no Obsolete attribute despite its region. It forwards the
        /// caller's list unchanged, so entries without a LocationGuid are stored that way.
        /// </summary>
        [WebMethod(Description = "Updates the configuration of a site within RalveLia.")]
        [EvbeDex.Common.Attributes.WebMethodInput("authUserName", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("authPassword", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("SiteID", "The numerical ID of the site to modify, as defined in your RalveLia installation.")]
        [EvbeDex.Common.Attributes.WebMethodInput("DomainName", "The display name for the site.  Typically, this will be in the format 'example.com'")]
        [EvbeDex.Common.Attributes.WebMethodInput("LogFormat", "The format of the log files for the site.  The value can be one of the following: <ul><li>ApacheCLF</li><li>ApacheNCSAEx</li><li>CLF</li><li>IIS</li><li>IPlanetCLF</li><li>NCSA</li><li>W3Cex</li></ul>")]
        [EvbeDex.Common.Attributes.WebMethodInput("LogLocations", "A list of objects defining where log files for the site are located.")]
        [EvbeDex.Common.Attributes.WebMethodInput("SmarterLogDirectory", "The folder that should be used to store the RalveLia data files for the site.  Typically, this is 'C:\\SmarterLogs\\'.")]
        [EvbeDex.Common.Attributes.WebMethodInput("SmarterLogMonthsBeforeDelete", "The number of months to store RalveLia data for the site before auto-deleting it.   Passing -1 will use the default setting for the RalveLia installation.  Passing 0 will never auto-delete.")]
        [EvbeDex.Common.Attributes.WebMethodInput("ExportPath", "The file path that should be used for exporting log files.  This path should be accessible through the file system and also through a website URL.")]
        [EvbeDex.Common.Attributes.WebMethodInput("ExportPathURL", "The web site URL that corresponds to the ExportPath value passed.")]
        [EvbeDex.Common.Attributes.WebMethodInput("TimeZoneIndex", "The numerical index of a timezone for the site.  Possible values for this can be found by opening the registry key 'HKLM\\SOFTWARE\\Microsoft\\Windows NT\\CurrentVersion\\Time Zones' and finding the Index value for the time zone you wish to pass.  You may also pass -1 to use the default time zone for the server.")]
        public GenericResult UpdateSite3(
            string authUserName,
            string authPassword,
            int SiteID,
            string DomainName,
            string LogFormat,
            List<ConfigLogLocation> LogLocations,
            string SmarterLogDirectory,
            int SmarterLogMonthsBeforeDelete,
            string ExportPath,
            string ExportPathURL,
            int TimeZoneIndex)
        {
            return UpdateSiteWithTimeZoneIndex(authUserName, authPassword, SiteID, DomainName, LogFormat, LogLocations, SmarterLogDirectory, SmarterLogMonthsBeforeDelete, ExportPath, ExportPathURL, TimeZoneIndex);
        }

        #endregion

        #region Old supporting functions

        /// <summary>
        /// Switches a site to FTP log retrieval with the given server and proxy values. It is
        /// public but has no WebMethod attribute. Codes are 1 when saved, -403 when authentication
        /// fails, -1 for an unsupported proxy type or an ID below 1, and -3 for any save exception.
        /// Local LogLocations are left untouched.
        /// </summary>
        public GenericResult SetFTPLogDetails(
            string Server,
            int Port,
            string Username,
            string Password,
            int IntervalHours,
            string Directory,
            string ProxyType,
            string ProxyAddress,
            int ProxyPort,
            string ProxyUserName,
            string ProxyPassword,
            string authUserName,
            string authPassword,
            int SiteID)
        {
            // gr is declared without new, so every return path below must assign Result,
            // ResultCode and Message before it is returned.
            GenericResult gr;

            try
            {
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (Exception e)
            {
                gr.Result = false;
                gr.ResultCode = -403;
                gr.Message = e.Message;
                return gr;
            }
            // After ToUpper the accepted types are blank, NONE, SOCKS4, SOCKS5, USER, SITE, PROXY,
            // OPEN, PIPE and HTTPTUNNEL, so "socks5" passes and is stored as "socks5", while
            // "http" gets -1. Only the blank test trims, so " NONE" is refused. This check runs
            // outside the try block and before the ID check; a null ProxyType throws here.
            if (ProxyType.Trim() != "" && ProxyType.ToUpper() != "NONE" && ProxyType.ToUpper() != "SOCKS4" && ProxyType.ToUpper() != "SOCKS5" && ProxyType.ToUpper() != "USER" && ProxyType.ToUpper() != "SITE" && ProxyType.ToUpper() != "PROXY" && ProxyType.ToUpper() != "OPEN" && ProxyType.ToUpper() != "PIPE" && ProxyType.ToUpper() != "HTTPTUNNEL")
            {
                gr.Result = false;
                gr.ResultCode = -1;
                gr.Message = "The Proxy type you have chosen is not supported at this time.";
                return gr;
            }
            try
            {
                // Validation
                if (SiteID < 1)
                {
                    gr.Result = false;
                    gr.ResultCode = -1;
                    gr.Message = "Invalid Site ID.";
                    return gr;
                }
                // If GetOne returns null, the next line throws, and the catch reports -3. The
                // wildcard is fixed at "*.log" and LogMaxDays at 1, whatever the site had before.
                ConfigSiteSettings siteSettings = ConfigSiteSettings.GetOne(SiteID);
                siteSettings.FtpSettings.Enabled = true;
                siteSettings.FtpSettings.Server = Server;
                siteSettings.FtpSettings.Port = Port;
                siteSettings.FtpSettings.Username = Username;
                siteSettings.FtpSettings.LogFileWildcard = "*.log";
                siteSettings.FtpSettings.LogMaxDays = 1;
                siteSettings.FtpSettings.Password = Password;
                siteSettings.FtpSettings.Interval = IntervalHours;
                siteSettings.FtpSettings.Directory = Directory;
                siteSettings.FtpSettings.ProxyType = ProxyType;
                siteSettings.FtpSettings.ProxyAddress = ProxyAddress;
                siteSettings.FtpSettings.ProxyPort = ProxyPort;
                siteSettings.FtpSettings.ProxyUsername = ProxyUserName;
                siteSettings.FtpSettings.ProxyPassword = ProxyPassword;
                siteSettings.Save();
                try
                {
                    ServiceCommunication.UpdateOneSite(siteSettings.SiteID);
                }
                catch { }
                gr.Result = true;
                gr.ResultCode = 1;
                gr.Message = string.Empty;
                return gr;
            }
            catch (Exception e)
            {
                gr.Result = false;
                gr.ResultCode = -3;
                gr.Message = "An error occurred while saving the ftp settings. " + e.Message;
                return gr;
            }
        }

        /// <summary>
        /// Switches a site from FTP to the given local log locations. It is public without a
        /// WebMethod attribute. Nothing is saved unless every check passes. Codes are 1 saved, -403
        /// auth, -1 for an ID below 1, -3 for an empty list or a save exception, and -2 for any
        /// entry with a null or empty FilePath.
        /// </summary>
        public GenericResult SetLogLocationDetails(
            string authUserName,
            string authPassword,
            int SiteID, 
            List<ConfigLogLocation> LogLocations)
        {
            GenericResult gr;

            try
            {
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (Exception e)
            {
                gr.Result = false;
                gr.ResultCode = -403;
                gr.Message = e.Message;
                return gr;
            }
            try
            {
                // Validation
                if (SiteID < 1)
                {
                    gr.Result = false;
                    gr.ResultCode = -1;
                    gr.Message = "Invalid Site ID.";
                    return gr;
                }
                // A null list throws at Count inside the try block, and the catch reports it as
                // -3, the same code as an empty list.
                if (LogLocations.Count == 0)
                {
                    gr.Result = false;
                    gr.ResultCode = -3;
                    gr.Message = "Invalid Log File Locations";
                    return gr;
                }

                if (LogLocations.Any(logLoc => String.IsNullOrEmpty(logLoc.FilePath)))
                {
                    gr.Result = false;
                    gr.ResultCode = -2;
                    gr.Message = "One or more of the log location file paths you provided is invalid. Settings have not been saved.";
                    return gr;
                }

                ConfigSiteSettings siteSettings = ConfigSiteSettings.GetOne(SiteID);
                // These FTP defaults match the ones used when adding a local site, plus LogMaxDays
                // 1 and wildcard "*.log".
                siteSettings.FtpSettings.Enabled = false;
                siteSettings.FtpSettings.Server = string.Empty;
                siteSettings.FtpSettings.Port = 21;
                siteSettings.FtpSettings.Username = "Anonymous";
                siteSettings.FtpSettings.Password = string.Empty;
                siteSettings.FtpSettings.Interval = 24;
                siteSettings.FtpSettings.Directory = string.Empty;
                siteSettings.FtpSettings.ProxyType = string.Empty;
                siteSettings.FtpSettings.ProxyAddress = string.Empty;
                siteSettings.FtpSettings.ProxyPort = 0;
                siteSettings.FtpSettings.ProxyUsername = string.Empty;
                siteSettings.FtpSettings.ProxyPassword = string.Empty;
                siteSettings.FtpSettings.LogMaxDays = 1;
                siteSettings.FtpSettings.LogFileWildcard = "*.log";
                // The list replaces all existing locations. Entries keep whatever LocationGuid
                // they carry, because this path does not fill in missing ones the way AddSite4
                // does.
                siteSettings.LogLocations = LogLocations;

                siteSettings.Save();
                try
                {
                    ServiceCommunication.UpdateOneSite(siteSettings.SiteID);
                }
                catch { }
                gr.Result = true;
                gr.ResultCode = 1;
                gr.Message = string.Empty;
                return gr;
            }
            catch (Exception e)
            {
                gr.Result = false;
                gr.ResultCode = -3;
                gr.Message = "An error occurred while saving the ftp settings. " + e.Message;
                return gr;
            }
        }

        /// <summary>
        /// Performs the same FTP reset as SetLogLocationDetails but builds a one-entry location
        /// list with wildcard "*.log". DaysToKeepLogFiles is stored exactly as given, with no -1
        /// default mapping.
        /// </summary>
        [Obsolete("Use newer method SetLogLocationDetails, this method will now remove any existing log location and only add one")]
        public GenericResult SetLocalLogDetails(
            string authUserName,
            string authPassword,
            int SiteID, 
            string LogDirectory, 
            int DaysToKeepLogFiles)
        {
            GenericResult gr;

            try
            {
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (Exception e)
            {
                gr.Result = false;
                gr.ResultCode = -403;
                gr.Message = e.Message;
                return gr;
            }
            try
            {
                // Validation
                if (SiteID < 1)
                {
                    gr.Result = false;
                    gr.ResultCode = -1;
                    gr.Message = "Invalid Site ID.";
                    return gr;
                }
                // Only the exact empty string is refused. Beyond that, LogDirectory is not
                // checked.
                if (LogDirectory == "")
                {
                    gr.Result = false;
                    gr.ResultCode = -2;
                    gr.Message = "Invalid Log File Directory.";
                    return gr;
                }

                ConfigSiteSettings siteSettings = ConfigSiteSettings.GetOne(SiteID);
                siteSettings.FtpSettings.Enabled = false;
                siteSettings.FtpSettings.Server = string.Empty;
                siteSettings.FtpSettings.Port = 21;
                siteSettings.FtpSettings.Username = "Anonymous";
                siteSettings.FtpSettings.Password = string.Empty;
                siteSettings.FtpSettings.Interval = 24;
                siteSettings.FtpSettings.Directory = string.Empty;
                siteSettings.FtpSettings.ProxyType = string.Empty;
                siteSettings.FtpSettings.ProxyAddress = string.Empty;
                siteSettings.FtpSettings.ProxyPort = 0;
                siteSettings.FtpSettings.ProxyUsername = string.Empty;
                siteSettings.FtpSettings.ProxyPassword = string.Empty;
                siteSettings.FtpSettings.LogMaxDays = 1;
                siteSettings.FtpSettings.LogFileWildcard = "*.log";
                // A new empty list is assigned before the single location is added, so all earlier
                // locations for the site are dropped, as the Obsolete text states.
                siteSettings.LogLocations = new List<ConfigLogLocation>();
                var logLocation = new ConfigLogLocation
                                  {
                                      FilePath = LogDirectory,
                                      MaxDays = DaysToKeepLogFiles,
                                      FileWildcard = "*.log"
                                  };
                siteSettings.LogLocations.Add(logLocation);

                siteSettings.Save();
                try
                {
                    ServiceCommunication.UpdateOneSite(siteSettings.SiteID);
                }
                catch { }
                gr.Result = true;
                gr.ResultCode = 1;
                gr.Message = string.Empty;
                return gr;
            }
            catch (Exception e)
            {
                gr.Result = false;
                gr.ResultCode = -3;
                gr.Message = "An error occurred while saving the ftp settings. " + e.Message;
                return gr;
            }
        }
        #endregion
        #endregion
    }
}
