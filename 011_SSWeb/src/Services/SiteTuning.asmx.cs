/*
 * Serves SOAP web methods that read and save the site tuning settings of a site, start, pause and
 * resume a tuning scan, and list the issues the scan found. Every public method authenticates the
 * caller first and then hands the work to ServiceCommunication. The obsolete first versions report
 * failure only through Result and Message, or through an empty value. The "2" versions return a
 * result struct in which ResultCode is -403 for failed authentication, -1 for a failed operation
 * and 1 for success. The two issue-listing methods skip dismissed issues and build display text
 * through GetPath, GetPriority, GetSiteTuningString, PageLink and GlobalString.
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
using RalveLia.Config.SiteTuning;
using EvbeDex.Common;
using EvbeDex.Common.Attributes;
using EvbeDex.Common.IO.Logging;
using EvbeDex.Web;
using SSWeb.HelperClasses;

namespace SSWeb.Services
{
    /// <summary>
    /// SiteTuning API
    /// </summary>
    [WebService(Namespace = "http://www.stats-vendor.example/ralvelia/SiteTuning.asmx", Description = "This web service contains methods that control site tuning for sites on your RalveLia installation.")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [ToolboxItem(false)]
    public class SiteTuning : WebService
    {
        #region Site Tuning methods

        /// <summary>
        /// Gets the current site tuning settings for a site
        /// </summary>
        [WebMethod]
        [Obsolete("This function is now obsolete and has been replaced with the function GetSiteTuningSettings2.")]
        public SiteTuningSettings GetSiteTuningSettings(string authUserName, string authPassword, int SiteID)
        {
            SiteTuningSettings settings;
            settings = default(SiteTuningSettings);
            // SiteId 0 marks "no settings". It is returned both when authentication fails and when
            // no usable configuration exists, so callers cannot tell the two cases apart.
            settings.SiteId = 0;
            try
            {
                //check for authentication
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch
            {
                // The exception is discarded, so a caller gets no reason for the failure.
                return settings;
            }

            // This call has no try block, so an exception from it leaves the web method as a SOAP
            // fault rather than an empty settings value.
            ConfigSiteTuning configTuning = ServiceCommunication.GetSiteTuningSetting(SiteID);
            // Add it to the settings
            if (configTuning != null && configTuning.enabled != null)
            {
                // The fields are copied only when a configuration exists and its nullable enabled
                // flag has a value. Otherwise every field except SiteId 0 stays at its default.
                settings.SiteId = configTuning.siteId;
                settings.Enabled = configTuning.enabled.Value;
                settings.ScanFrequency = configTuning.scanFrequency;
                settings.MaxPages = configTuning.maxPages;
                settings.MaxPagesPerMinute = configTuning.maxPagesPerMinute;
                settings.MaxQueryPages = configTuning.maxQueryPages;
            }
            return settings;
        }

        /// <summary>
        /// Gets the current site tuning settings for a site
        /// </summary>
        /// <param name="SiteID">The numerical ID of the site, as defined in your RalveLia installation.</param>
        /// <returns>The current site tuning setting for the site as well as the results of the function call.</returns>
        [WebMethod(Description = "Get site tuning settings for a specific site.")]
        [WebMethodInput("authUserName", "")]
        [WebMethodInput("authPassword", "")]
        [WebMethodInput("SiteID", "The numerical ID of the site, as defined in your RalveLia installation.")]
        public TuningResult GetSiteTuningSettings2(string authUserName, string authPassword, int SiteID)
        {
            TuningResult result;
            result = default(TuningResult);
            // The settings start with SiteId 0 so that both the authentication failure and the
            // "nothing configured" case return the same recognisable empty value.
            var settings = new SiteTuningSettings { SiteId = 0 };
            try
            {
                //check for authentication
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (Exception ex)
            {
                result.Result = false;
                result.ResultCode = -403;
                result.Message = ex.Message;
                result.TuningSettings = settings;
                return result;
            }
            // As in the obsolete version, exceptions from this lookup are not caught and reach the
            // caller as a fault.
            ConfigSiteTuning configTuning = ServiceCommunication.GetSiteTuningSetting(SiteID);
            // Add it to the settings
            if (configTuning != null && configTuning.enabled != null)
            {
                settings.SiteId = configTuning.siteId;
                settings.Enabled = configTuning.enabled.Value;
                settings.ScanFrequency = configTuning.scanFrequency;
                settings.MaxPages = configTuning.maxPages;
                settings.MaxPagesPerMinute = configTuning.maxPagesPerMinute;
                settings.MaxQueryPages = configTuning.maxQueryPages;
            }
            // Success is reported even when nothing was found. Callers must check
            // TuningSettings.SiteId for 0 to detect missing settings.
            result.Result = true;
            result.ResultCode = 1;
            result.Message = string.Empty;
            result.TuningSettings = settings;
            return result;
        }

        /// <summary>
        /// Saves site tuning settings for a site
        /// </summary>
        /// <param name="ScanFrequency">
        /// Not yet implemented
        /// </param>
        [WebMethod]
        [Obsolete("This function is now obsolete and has been replaced with the function SetSiteTuningSettings2.")]
        public SiteTuningResult SetSiteTuningSettings(string authUserName, string authPassword, int SiteID, bool Enabled, int ScanFrequency, int MaxPages, int MaxPagesPerMinute, int MaxQueryPages)
        {
            SiteTuningResult result;
            ConfigSiteTuning configTuning;
            result = default(SiteTuningResult);
            // Result starts as false, so the failure paths below only need to set Message.
            result.Result = false;
            result.Message = "";
            try
            {
                //check for authentication
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (Exception ex)
            {
                //handle exception 
                result.Message = ex.Message;
                return result;
            }


            // Every argument is passed through unchanged into the configuration object, including
            // ScanFrequency, with no range checks in this method.
            configTuning = new ConfigSiteTuning { siteId = SiteID, enabled = Enabled, scanFrequency = ScanFrequency, maxPages = MaxPages, maxPagesPerMinute = MaxPagesPerMinute, maxQueryPages = MaxQueryPages };
            try
            {
                ServiceCommunication.SetSiteTuning(configTuning);
                // Result becomes true only when SetSiteTuning returns without throwing.
                result.Result = true;
            }
            catch (Exception ex)
            {
                // On a failed save, Result keeps its initial false and only the exception text is
                // reported.
                result.Message = ex.Message;
            }
            return result;
        }

        /// <summary>
        /// Saves site tuning settings for a site
        /// </summary>
        /// <param name="SiteID">The numerical ID of the site, as defined in your RalveLia installation.</param>
        /// <param name="Enabled">Pass a value of true to enable site tuning on the site.  Pass false to disable site tuning for the site.</param>
        /// <param name="ScanFrequency">This property is reserved for future use.  Implementors should pass a value of 30.</param>
        /// <param name="MaxPages">The maximum number of pages that will be scanned during a site tuning pass.  Once this number of pages is hit, site tuning will abort the scan.</param>
        /// <param name="MaxPagesPerMinute">The pages per minute that will be scanned during a site tuning pass.  Set this value higher than 10 if you control the web server and do not mind the higher load of requests.</param>
        /// <param name="MaxQueryPages">The maximum number of query string variants that will be scanned for a page before the site tuning scanner ignores that page.</param>
        /// <returns>If the operation was successful.</returns>
        [WebMethod(Description = "Set site tuning settings.")]
        [WebMethodInput("authUserName", "")]
        [WebMethodInput("authPassword", "")]
        [WebMethodInput("SiteID", "The numerical ID of the site, as defined in your RalveLia installation.")]
        [WebMethodInput("Enabled", "Pass a value of true to enable site tuning on the site.  Pass false to disable site tuning for the site.")]
        [WebMethodInput("ScanFrequency", "This property is reserved for future use.  Implementors should pass a value of 30.")]
        [WebMethodInput("MaxPages", "The maximum number of pages that will be scanned during a site tuning pass.  Once this number of pages is hit, site tuning will abort the scan.")]
        [WebMethodInput("MaxPagesPerMinute", "The pages per minute that will be scanned during a site tuning pass.  Set this value higher than 10 if you control the web server and do not mind the higher load of requests.")]
        [WebMethodInput("MaxQueryPages", "The maximum number of query string variants that will be scanned for a page before the site tuning scanner ignores that page.")]
        public GenericResult SetSiteTuningSettings2(string authUserName, string authPassword, int SiteID, bool Enabled, int ScanFrequency, int MaxPages, int MaxPagesPerMinute, int MaxQueryPages)
        {
            GenericResult result;
            ConfigSiteTuning configTuning;
            result = default(GenericResult);
            result.Result = false;
            result.Message = "";
            try
            {
                //check for authentication
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (Exception ex)
            {
                //handle exception 
                result.Result = false;
                // Authentication failures use -403, matching the other "2" methods in both
                // services.
                result.ResultCode = -403;
                result.Message = ex.Message;
                return result;
            }


            // The values are stored exactly as given. For example, MaxPages 0 or a negative
            // MaxPagesPerMinute is sent to SetSiteTuning as is.
            configTuning = new ConfigSiteTuning { siteId = SiteID, enabled = Enabled, scanFrequency = ScanFrequency, maxPages = MaxPages, maxPagesPerMinute = MaxPagesPerMinute, maxQueryPages = MaxQueryPages };

            try
            {
                ServiceCommunication.SetSiteTuning(configTuning);
                result.Result = true;
            }
            catch (Exception ex)
            {
                result.Result = false;
                result.ResultCode = -1;
                // The message is a fixed sentence, a line break, then the exception's own message.
                result.Message = "An error occurred while setting site tuning settings." + Environment.NewLine + ex.Message;
                return result;
            }
            // These success values are set only after the save returned normally, because the
            // catch block above always returns.
            result.Result = true;
            result.ResultCode = 1;
            result.Message = string.Empty;
            return result;
        }

        /// <summary>
        /// Starts site tuning for a site
        /// </summary>
        [WebMethod]
        [Obsolete("This function is now obsolete and has been replaced with the function StartSiteTuning2.")]
        public SiteTuningResult StartSiteTuning(string authUserName, string authPassword, int SiteID)
        {
            SiteTuningResult result;
            result = default(SiteTuningResult);
            result.Result = false;
            result.Message = "";
            try
            {
                //check for authentication
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (Exception ex)
            {
                //handle exception 
                result.Message = ex.Message;
                // An authentication failure returns Result false with the exception text and never
                // tries to start the scan.
                return result;
            }
            try
            {
                // The start request goes through for this one site. Result turns true only if the
                // call does not throw.
                ServiceCommunication.StartSiteTuning(SiteID);
                result.Result = true;
            }
            catch (Exception ex)
            {
                result.Message = ex.Message;
            }
            return result;
        }

        /// <summary>
        /// Starts site tuning for a site
        /// </summary>
        /// <param name="SiteID">The numerical ID of the site, as defined in your RalveLia installation.</param>
        /// <returns>If the operation was successful.</returns>
        [WebMethod(Description = "Start site tuning scan for a site.")]
        [WebMethodInput("authUserName", "")]
        [WebMethodInput("authPassword", "")]
        [WebMethodInput("SiteID", "The numerical ID of the site, as defined in your RalveLia installation.")]
        public GenericResult StartSiteTuning2(string authUserName, string authPassword, int SiteID)
        {
            GenericResult result;
            result = default(GenericResult);
            result.Result = false;
            result.Message = "";
            try
            {
                //check for authentication
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (Exception ex)
            {
                //handle exception 
                result.Result = false;
                result.ResultCode = -403;
                result.Message = ex.Message;
                return result;
            }
            try
            {
                ServiceCommunication.StartSiteTuning(SiteID);
            }
            catch (Exception ex)
            {
                result.Result = false;
                result.ResultCode = -1;
                // For SiteID 7 the message reads "An error occurred while starting site tuning for
                // site 7.", a line break, then the exception text.
                result.Message = string.Format("An error occurred while starting site tuning for site {0}.", SiteID) + Environment.NewLine + ex.Message;
                return result;
            }
            result.Result = true;
            result.ResultCode = 1;
            // For SiteID 7 this gives "Site tuning started for site 7". It confirms only that the
            // start request did not throw.
            result.Message = string.Format("Site tuning started for site {0}", SiteID);
            return result;
        }

        /// <summary>
        /// Pauses site tuning for a site
        /// </summary>
        [WebMethod]
        [Obsolete("This function is now obsolete.", false)]
        public SiteTuningResult PauseSiteTuning(string authUserName, string authPassword, int SiteID)
        {
            SiteTuningResult result;
            result = default(SiteTuningResult);
            result.Result = false;
            result.Message = "";
            try
            {
                //check for authentication
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (Exception ex)
            {
                //handle exception 
                result.Message = ex.Message;
                return result;
            }
            try
            {
                // PauseSiteTuning takes a list of site IDs, so the single site is wrapped in a
                // one-element list.
                ServiceCommunication.PauseSiteTuning(new List<int> { SiteID });
                result.Result = true;
            }
            catch (Exception ex)
            {
                // A failed pause leaves Result false and reports the exception text.
                result.Message = ex.Message;
            }
            return result;
        }

        /// <summary>
        /// Resumes site tuning for a site
        /// </summary>
        [WebMethod]
        [Obsolete("This function is now obsolete.", false)]
        public SiteTuningResult ResumeSiteTuning(string authUserName, string authPassword, int SiteID)
        {
            SiteTuningResult result;
            result = default(SiteTuningResult);
            result.Result = false;
            result.Message = "";
            try
            {
                //check for authentication
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (Exception ex)
            {
                //handle exception 
                result.Message = ex.Message;
                return result;
            }
            try
            {
                // As with pausing, the one site is passed as a single-element list to the
                // list-based resume call.
                ServiceCommunication.ResumeSiteTuning(new List<int> { SiteID });
                result.Result = true;
            }
            catch (Exception ex)
            {
                result.Message = ex.Message;
            }
            return result;
        }

        /// <summary>
        /// Gets a list of site tuning issues
        /// </summary>
        [WebMethod]
        [Obsolete("This function is now obsolete and has been replaced with the function GetSiteTuningIssues2.")]
        public List<SiteTuningIssue> GetSiteTuningIssues(string authUserName, string authPassword, int SiteID)
        {
            List<SiteTuningIssue> issues;
            // The list is created before authentication, so a failed login returns an empty list
            // that looks just like a site with no issues.
            issues = new List<SiteTuningIssue>();
            try
            {
                //check for authentication
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch
            {
                return issues;
            }

            try
            {
                // Each SiteTuningError in the returned collection is checked, and dismissed issues
                // are left out of the result.
                foreach (SiteTuningError issue in ServiceCommunication.GetSiteTuningErrors(SiteID).collections)
                {
                    if (!issue.isDismissed)
                    {
                        // Url is passed with local false, so GetPath returns it unchanged. Type
                        // comes from the resource key "~SiteTuning_" plus errorType. Description
                        // uses the same key with "_D" appended, so an errorType X reads
                        // "~SiteTuning_X" and "~SiteTuning_X_D".
                        issues.Add(new SiteTuningIssue
                                   {
                                       Url = GetPath(issue.url, false),
                                       Type = GlobalString("~SiteTuning_" + issue.errorType),
                                       Severity = GetPriority(issue.errorPriority),
                                       Description = GetSiteTuningString("~SiteTuning_" + issue.errorType + "_D", issue)
                                   }
                            );
                    }
                }
            }
            catch
            {
                // On any failure the issues already added are returned, so a partial list gives no
                // sign of the error.
                return issues;
            }
            return issues;
        }

        /// <summary>
        /// Gets a list of site tuning issues
        /// </summary>
        /// <param name="SiteID">The numerical ID of the site, as defined in your RalveLia installation.</param>
        /// <returns>List of site tuning issues.</returns>
        [WebMethod(Description = "Returns a list of issues found in site tuning for a specific site.")]
        [WebMethodInput("authUserName", "")]
        [WebMethodInput("authPassword", "")]
        [WebMethodInput("SiteID", "The numerical ID of the site, as defined in your RalveLia installation.")]
        public TuningIssueResult GetSiteTuningIssues2(string authUserName, string authPassword, int SiteID)
        {
            TuningIssueResult result;
            result = default(TuningIssueResult);
            // The list exists before authentication, so TuningIssues is non-null on every return
            // path, including the -403 one.
            List<SiteTuningIssue> issues = new List<SiteTuningIssue>();
            try
            {
                //check for authentication
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (Exception ex)
            {
                result.Result = false;
                result.ResultCode = -403;
                result.Message = ex.Message;
                result.TuningIssues = issues;
                return result;
            }

            try
            {
                // The filtering and mapping match the obsolete GetSiteTuningIssues, so a change to
                // one usually belongs in the other too.
                foreach (SiteTuningError issue in ServiceCommunication.GetSiteTuningErrors(SiteID).collections)
                {
                    if (!issue.isDismissed)
                    {
                        issues.Add(new SiteTuningIssue
                                   {
                                       Url = GetPath(issue.url, false),
                                       Type = GlobalString("~SiteTuning_" + issue.errorType),
                                       Severity = GetPriority(issue.errorPriority),
                                       Description = GetSiteTuningString("~SiteTuning_" + issue.errorType + "_D", issue)
                                   }
                            );
                    }
                }
            }
            catch (Exception ex)
            {
                result.Result = false;
                result.ResultCode = -1;
                result.Message = string.Format("An error occurred while getting site tuning settings {0}.", SiteID) + Environment.NewLine + ex.Message;
                // Issues converted before the exception are still returned next to Result false.
                result.TuningIssues = issues;
                return result;
            }
            result.Result = true;
            result.ResultCode = 1;
            // The "n0" format adds group separators and no decimals under the current culture, so
            // 1234 issues reads "1,234 issues were found" in an English culture.
            result.Message = string.Format("{0:n0} issues were found", issues.Count);
            result.TuningIssues = issues;
            return result;
        }
        #endregion

        #region Support functions

        private string GetPath(string Url, bool local)
        {
            if (Url == "" || Url == "/")
                return Url;
            try
            {
                if (local)
                {
                    Uri uri = new Uri(Url);
                    return uri.PathAndQuery;
                }
                else
                    return Url;
            }
            catch
            {
                return Url;
            }
        }

        //gets the display text for an error priority
        private string GetPriority(ErrorPriority errorPriority)
        {
            // Low, Medium and High map to their global strings, and any other value, including an
            // undefined one, falls to None.
            switch (errorPriority)
            {
                case ErrorPriority.Low:
                    {
                        return GlobalStrings.Low;
                    }
                case ErrorPriority.Medium:
                    {
                        return GlobalStrings.Medium;
                    }
                case ErrorPriority.High:
                    {
                        return GlobalStrings.High;
                    }
                default:
                    {
                        return GlobalStrings.None;
                    }
            }
        }

        //gets a description for an error based on the error struct
        private string GetSiteTuningString(string s, SiteTuningError error)
        {
            // Rewrites URL-like parameters into full links, fills the numbered placeholders of the
            // resource text s, then replaces the [PAGE], [TYPE] and [PRIORITY] tokens.
            var errorParams = error.errorParams;
            if ((error != null))
            {
                int I = 0;
                int UBound = error.errorParams.Length - 1;
                for (I = 0; I <= UBound; I++)
                {
                    if (error.errorParams[I] != null)
                    {
                        if (error.errorParams[I].ToString().StartsWith("http") || error.errorParams[I].ToString().StartsWith("www"))
                            errorParams[I] = PageLink(error.errorParams[I].ToString());
                        else
                            errorParams[I] = error.errorParams[I];
                    }
                }
            }
            // The resource text is used as a composite format string, so {0}, {1} and so on are
            // filled with the parameters in order. The text must not refer to a placeholder index
            // beyond the parameter count, or string.Format throws.
            s = string.Format(GlobalString(s), errorParams);
            // The bracket tokens are replaced only after formatting, so braces inside the inserted
            // URL, type or priority text are never read as format placeholders.
            s = s.Replace("[PAGE]", PageLink(error.url));
            s = s.Replace("[TYPE]", GlobalString("~SiteTuning_" + error.errorType));
            s = s.Replace("[PRIORITY]", GetPriority(error.errorPriority));
            return s;
        }

        //makes sure the page url starts with http
        private string PageLink(string Url)
        {
            try
            {
                if (!Url.StartsWith("http"))
                    Url = "http://" + Url;
                return Url;
            }
            catch
            {
                // A null Url makes StartsWith throw, and the catch then returns the null
                // unchanged.
                return Url;
            }
        }

        /// <summary>
        /// All resource lookups in this class go through this one wrapper around the global
        /// resource manager.
        /// </summary>
        private string GlobalString(string ID)
        {
            return ResourceManager.GetGlobalResourceString(ID);
        }
        #endregion

        #region Structures
        /// <summary>
        /// Represents an site tuning issue
        /// </summary>
        public struct SiteTuningIssue
        {
            [WebServiceDescription("The textual description of an issue.")]
            public string Description;

            /// <summary>
            /// Holds the display text from GetPriority, so it can also be the None text for a
            /// priority outside the three named values.
            /// </summary>
            [WebServiceDescription("The severity of an issue.  Possible values are: <ul><li>Low</li><li>Medium</li><li>High</li></ul>")]
            public string Severity;

            [WebServiceDescription("The type/category of an issue.")]
            public string Type;

            [WebServiceDescription("The URL in which the issue occurred.")]
            public string Url;
        }

        /// <summary>
        /// Represents the result of a site tuning operation
        /// </summary>
        public struct SiteTuningResult
        {
            [WebServiceDescription("A text message explaining the results of the operation, including the reason for any failures.")]
            public string Message;

            [WebServiceDescription("Returns true if the function call was successful.")]
            public bool Result;
        }

        /// <summary>
        /// Represents site tuning settings for a site
        /// </summary>
        public struct SiteTuningSettings
        {
            [WebServiceDescription("True if site tuning is enabled for the site.")]
            public bool Enabled;

            [WebServiceDescription("The maximum number of pages that will be scanned for the site during a site tuning session.")]
            public int MaxPages;

            [WebServiceDescription("The maximum rate at which pages will be scanned in a site tuning session.")]
            public int MaxPagesPerMinute;

            [WebServiceDescription("The maximum number of query string variants that can be passed to a page before site tuning starts ignoring the page.")]
            public int MaxQueryPages;

            /// <summary>
            /// The value is still copied from the stored configuration and accepted by the setters
            /// unchanged.
            /// </summary>
            [WebServiceDescription("This variable is currently unused.")]
            public int ScanFrequency;

            /// <summary>
            /// A value of 0 is what the getters return when authentication fails or no enabled
            /// setting exists.
            /// </summary>
            [WebServiceDescription("The numerical ID of the site, as defined in RalveLia.")]
            public int SiteId;
        }

        /// <summary>
        /// Represents the result of the call to retrieve the existing tuning settings for a site
        /// </summary>
        public struct TuningResult
        {
            [WebServiceDescription("Returns true if the function call was successful.")]
            public bool Result;

            [WebServiceDescription("A result code, which differs by function.")]
            public int ResultCode;

            [WebServiceDescription("A text message explaining the results of the operation, including the reason for any failures.")]
            public string Message;

            [WebServiceDescription("Contains all the tuning settings for a specific site.")]
            public SiteTuningSettings TuningSettings;
        }

        /// <summary>
        /// Represents the result of a site tuning call
        /// </summary>
        public struct GenericResult
        {
            [WebServiceDescription("Returns true if the function call was successful.")]
            public bool Result;

            [WebServiceDescription("A result code, which differs by function.")]
            public int ResultCode;

            /// <summary>
            /// On success, the "2" setter leaves this empty, while StartSiteTuning2 puts a
            /// confirmation sentence here.
            /// </summary>
            [WebServiceDescription("A text message explaining the results of the operation, including the reason for any failures.")]
            public string Message;
        }

        /// <summary>
        /// Represents the result of the call to get site tuning issues
        /// </summary>
        public struct TuningIssueResult
        {
            [WebServiceDescription("Returns true if the function call was successful.")]
            public bool Result;

            [WebServiceDescription("A result code, which differs by function.")]
            public int ResultCode;

            [WebServiceDescription("A text message explaining the results of the operation, including the reason for any failures.")]
            public string Message;

            [WebServiceDescription("List of issues found in site tuning scan.")]
            public List<SiteTuningIssue> TuningIssues;
        }
        #endregion
    }
}
