/*
 * Lets an administrator push a fixed set of setting values to every configured site through a web
 * service. UpdateAllDomainSettings checks the caller against the admin name and password in the
 * app config and refuses to start while a run is marked running. It then validates the values,
 * stores the field array in a static field and starts a background thread on UpdateFunction.
 * UpdateFunction walks every site from ConfigSite.GetAll, applies each field to the site's
 * settings or to each of its users, and records progress in the static status struct.
 * GetGlobalUpdateStatus returns that status to callers polling it, and ListGlobalUpdateFields
 * returns the catalog of names, types and defaults a client may send. Because status and fields
 * are static, one run is shared by all requests and service instances.
 */
#region Using Directives

using System;
using System.Linq;
using System.Threading;
using System.Web;
using System.Web.Services;
using System.Web.Services.Protocols;
using System.Xml.Serialization;
using System.Collections.Generic;
using RalveLia.Config;

using EvbeDex.Common.Attributes;

using RalveLia.Config.ConfigFiles;
using SSWeb.HelperClasses;
using EvbeDex.Web;

using EvbeDex.Common.ExtensionMethods;

#endregion

namespace SSWeb.Services
{
    [WebService(Namespace = "http://tempuri.org/SSWeb/svcGlobalUpdate", Description = "This web service contains methods that allow you to quickly update the settings for all sites at once.")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [System.ComponentModel.ToolboxItem(false)]
    public class svcGlobalUpdate : System.Web.Services.WebService
    {
        /// <summary>
        /// Guards status and fields; the web methods and UpdateFunction take it around every use.
        /// </summary>
        private static readonly object statusLocker = new object();
        /// <summary>
        /// Holds the most recently started worker thread; it is only assigned and started, while
        /// the running state itself is tracked in status.
        /// </summary>
        private static Thread thd;
        /// <summary>
        /// Shared progress record; being a struct, each write through svcGlobalUpdate.status
        /// changes the static value in place. It starts at default values (isRunning false, counts
        /// 0, Result false, Message null), so the first UpdateAllDomainSettings call is not
        /// blocked.
        /// </summary>
        private static GlobalUpdateStatusResult status;
        /// <summary>
        /// The field array for the current run, assigned by UpdateAllDomainSettings before the
        /// thread starts and read by UpdateFunction once per site.
        /// </summary>
        private static DomainSettingFieldStruct[] fields;

        /// <summary>
        /// Returned by UpdateAllDomainSettings: Result true with code 0 when the run starts, Result
        /// false with -1 for a failed login or a run already in progress, and -2 for a value out of
        /// range.
        /// </summary>
        public struct GenericResult
        {
            [WebServiceDescription("Returns true if the function call was successful.")]
            public bool Result;
            [WebServiceDescription("A result code, which differs by function.")]
            public int ResultCode;
            [WebServiceDescription("A text message explaining the results of the operation, including the reason for any failures.")]
            public string Message;            
        }

        /// <summary>
        /// Returned by ListGlobalUpdateFields; fields is an empty array rather than null when the
        /// login fails.
        /// </summary>
        public struct GlobalUpdateFieldListResult
        {
            [WebServiceDescription("Returns true if the function call was successful.")]
            public bool Result;
            [WebServiceDescription("A result code, which differs by function.")]
            public int ResultCode;
            [WebServiceDescription("A text message explaining the results of the operation, including the reason for any failures.")]
            public string Message;
            [WebServiceDescription("A list of fields, as defined in GlobalUpdateFieldInfoResult.")]
            public GlobalUpdateFieldInfoResult[] fields;
        }

        public struct GlobalUpdateFieldInfoResult
        {
            [WebServiceDescription("The name of the field.")]
            public string name;
            [WebServiceDescription("A description of what the field represents.")]
            public string description;
            [WebServiceDescription("The data type of the field.")]
            public string type;
            [WebServiceDescription("The default value of the field in RalveLia.")]
            public string defaultValue;
        }

        public struct GlobalUpdateFieldResult
        {
            [WebServiceDescription("Returns true if the function call was successful.")]
            public bool Result;
            [WebServiceDescription("A result code, which differs by function.")]
            public int ResultCode;
            [WebServiceDescription("A text message explaining the results of the operation, including the reason for any failures.")]
            public string Message;
            [WebServiceDescription("The name of the field.")]
            public string name;
            [WebServiceDescription("The value of the field.")]
            public string val;
        }

        /// <summary>
        /// Shape of the shared progress record. While a run is going, finishedCount includes the
        /// site currently being updated, so it reaches totalUpdateCount when the last site starts,
        /// not when it ends.
        /// </summary>
        public struct GlobalUpdateStatusResult
        {
            [WebServiceDescription("Returns true if the function call was successful.")]
            public bool Result;
            [WebServiceDescription("A result code, which differs by function.")]
            public int ResultCode;
            [WebServiceDescription("A text message explaining the results of the operation, including the reason for any failures.")]
            public string Message;
            [WebServiceDescription("True if the update process is still running.")]
            public bool isRunning;
            [WebServiceDescription("The total number of updates to perform.")]
            public int totalUpdateCount;
            [WebServiceDescription("The number of updates that have been completed.")]
            public int finishedCount;
        }

        /// <summary>
        /// One name and value pair from the caller; the name is matched after trimming and
        /// upper-casing, and val is a string converted per field.
        /// </summary>
        public struct DomainSettingFieldStruct
        {
            [WebServiceDescription("The name of the variable.")]
            public string name;
            [WebServiceDescription("The value of the variable.")]
            public string val;
        }



        /// <summary>
        /// Runs its checks in order and returns the first failure: login, then a run already in
        /// progress, then each field value in array order. Only if all pass does it reset the
        /// shared status, hand the fields to the worker and start it.
        /// </summary>
        [WebMethod(Description = "Begins the process of setting the specified properties on all sites of the installation.  This function will return quickly, then continue to apply the settings in a background process.  The status of the process can be retrieved by using the GetGlobalUpdateStatus function.")]
        [WebMethodInput("AuthUserName", "")]
        [WebMethodInput("AuthPassword", "")]
        [WebMethodInput("fields", "An array of structures that define names and values of properties to set.  The possible names of properties that can be set by this function are available by calling ListGlobalUpdateFields.")]
        public GenericResult UpdateAllDomainSettings(string AuthUserName, string AuthPassword, DomainSettingFieldStruct[] fields)
        {
            // Everything from the checks to starting the thread sits in one statusLocker scope, so
            // the test of isRunning and setting it true happen in the same scope.
            using (statusLocker.FullLock())
            {
                // Preset to success; each failed check overwrites the three fields and returns at
                // once, so the caller only sees the first problem.
                GenericResult res = new GenericResult();
                res.Message = "";
                res.ResultCode = 0;
                res.Result = true;
                #region "Checks"
                // Check for authorized user
                if (AppConfigFile.Settings.RalveLiaAdmin != AuthUserName || AppConfigFile.Settings.RalveLiaPassword.Trim() != AuthPassword.Trim())
                {
                    // The user name must match exactly, while both passwords are trimmed before
                    // comparing, so leading or trailing spaces in either are ignored.
                    res.ResultCode = -1;
                    res.Message = "Failed to log in.";
                    res.Result = false;
                    return res;
                }

                // Check for concurrent execution
                if (svcGlobalUpdate.status.isRunning)
                {
                    // isRunning is set true further down before the worker starts, and
                    // UpdateFunction clears it when it completes or catches an exception, so any
                    // call arriving during a run is refused here.
                    res.ResultCode = -1;
                    res.Message = "Process already running.  Please wait for it to complete";
                    res.Result = false;
                    return res;
                }
                #endregion
                #region "Value Checking"
                // Validate inputs
                foreach (DomainSettingFieldStruct f in fields)
                {
                    // The five integer fields are range-checked here and the three boolean fields
                    // must read true or false; a value that is not a number throws from
                    // Convert.ToInt32 instead of returning a result code. Other names pass
                    // unchecked, and names matched by no case in UpdateFunction are ignored there.
                    switch (f.name.Trim().ToUpper())
                    {
                        case "SMARTERLOGMAXMONTHS":
                            // Example: "1" is rejected (1 < 2 and not -1), while "-1" and "2"
                            // pass; a null value converts to 0 and is rejected as well.
                            if (Convert.ToInt32(f.val) < 2 && Convert.ToInt32(f.val) != -1)
                            {
                                res.ResultCode = -2;
                                res.Message = "SmarterLogMaxMonths cannot be less than 2 unless it is -1 (unlimited)";
                                res.Result = false;
                                return res;
                            }
                            break;
                        case "LOGMAXDAYS":
                            // Example: "7" is rejected, while "8" and "-1" are accepted.
                            if (Convert.ToInt32(f.val) < 8 && Convert.ToInt32(f.val) != -1)
                            {
                                res.ResultCode = -2;
                                res.Message = "LogMaxDays cannot be less than 8 unless it is -1 (unlimited)";
                                res.Result = false;
                                return res;
                            }
                            break;
                        case "ACCURACYTHRESHOLD":
                            // Only 1 through 10 inclusive pass, so "0" and "11" both return -2.
                            if (Convert.ToInt32(f.val) < 1 || Convert.ToInt32(f.val) > 10)
                            {
                                res.ResultCode = -2;
                                res.Message = "AccuracyThreshold must be between 1 && 10";
                                res.Result = false;
                                return res;
                            }
                            break;
                        case "DEFAULTROWCOUNT":
                            // Zero and negative values are rejected; a null value converts to 0
                            // and is rejected too.
                            if (Convert.ToInt32(f.val) < 1)
                            {
                                res.ResultCode = -2;
                                res.Message = "DefaultRowCount must be greater than 0";
                                res.Result = false;
                                return res;
                            }
                            break;
                        case "DEFAULTREPORTRANGEDAYS":
                            if (Convert.ToInt32(f.val) < 1)
                            {
                                res.ResultCode = -2;
                                res.Message = "DefaultReportRangeDays must be greater than 0";
                                res.Result = false;
                                return res;
                            }
                            break;
                        case "SHOWCHARTS":
                        case "RESOLVEIPS":
                        case "AUTOGENREPORTS":
                            bool b;
                            // A null value passes this check, and UpdateFunction's
                            // Convert.ToBoolean then turns it into false. Any other text must
                            // parse as a boolean, so "True" or "false" pass in any letter case,
                            // while "yes" or "1" return -2.
                            if (f.val != null && !bool.TryParse(f.val, out b))
                            {
                                res.ResultCode = -2;
                                res.Message = f.name.Trim() + " must be true or false";
                                res.Result = false;
                                return res;
                            }
                            break;
                    }
                }
                #endregion
                #region "Start"
                // Start the thread
                svcGlobalUpdate.status.finishedCount = 0;
                svcGlobalUpdate.status.isRunning = true;
                svcGlobalUpdate.status.Message = "Starting update process";
                svcGlobalUpdate.status.Result = true;
                svcGlobalUpdate.status.ResultCode = 0;
                svcGlobalUpdate.status.totalUpdateCount = 0;
                // Assigned before Start so that the new thread finds this run's array when it
                // begins reading.
                svcGlobalUpdate.fields = fields;
                thd = new Thread(new ThreadStart(UpdateFunction));
                // As a background thread it does not keep the process alive, so shutting down the
                // host process ends a run partway through.
                thd.IsBackground = true;
                thd.Start();
                #endregion
                // Returns as soon as the thread is started; success means the run began, not that
                // any site has been updated yet.
                return res;
            }
        }

        /// <summary>
        /// Meant to be polled after UpdateAllDomainSettings. It returns a login failure result, or
        /// otherwise the shared status as it stands.
        /// </summary>
        [WebMethod(Description = "Gets the status of the process that is performing the action previously started in UpdateAllDomainSettings.")]
        [WebMethodInput("AuthUserName", "")]
        [WebMethodInput("AuthPassword", "")]
        public GlobalUpdateStatusResult GetGlobalUpdateStatus(string AuthUserName, string AuthPassword)
        {
            using (statusLocker.FullLock())
            {
                // This local result is only returned when the login fails; a successful call
                // returns the shared status instead.
                GlobalUpdateStatusResult res = new GlobalUpdateStatusResult();
                res.Message = "";
                res.ResultCode = 0;
                res.Result = true;
                res.isRunning = false;
                res.totalUpdateCount = 0;
                res.finishedCount = 0;
                // Check for preconditions
                if (AppConfigFile.Settings.RalveLiaAdmin != AuthUserName || AppConfigFile.Settings.RalveLiaPassword.Trim() != AuthPassword.Trim())
                {
                    res.ResultCode = -1;
                    res.Message = "Failed to log in.";
                    res.Result = false;
                    return res;
                }

                // Returning the struct copies it inside the lock scope, so later worker updates do
                // not change what the caller received. If no run has happened yet, the copy still
                // has its defaults, including Result false.
                return svcGlobalUpdate.status;



            }
        }

        /// <summary>
        /// Builds a fixed catalog of nine field descriptions. It reads no shared state and takes no
        /// lock, so it works during a run.
        /// </summary>
        [WebMethod(Description = "Returns a list of all fields that can be globally configured using the UpdateAllDomainSettings function.")]
        [WebMethodInput("AuthUserName", "")]
        [WebMethodInput("AuthPassword", "")]
        public GlobalUpdateFieldListResult ListGlobalUpdateFields(string AuthUserName, string AuthPassword)
        {
            GlobalUpdateFieldListResult res = new GlobalUpdateFieldListResult();
            // Starts as an empty array so that the failed-login path still returns a non-null
            // list.
            res.fields = new GlobalUpdateFieldInfoResult[0];
            res.Message = "";
            res.ResultCode = 0;
            res.Result = true;
            List<GlobalUpdateFieldInfoResult> results = new List<GlobalUpdateFieldInfoResult>();

            // Check for preconditions
            if (AppConfigFile.Settings.RalveLiaAdmin != AuthUserName || AppConfigFile.Settings.RalveLiaPassword.Trim() != AuthPassword.Trim())
            {
                res.ResultCode = -1;
                res.Message = "Failed to log in.";
                res.Result = false;
                return res;
            }
            // These names are the ones UpdateFunction matches after upper-casing. defaultValue is
            // descriptive text only; nothing in this class writes it to any site.
            GlobalUpdateFieldInfoResult fieldOption = new GlobalUpdateFieldInfoResult();
            fieldOption.name = "SmarterLogMaxMonths";
            fieldOption.type = "int";
            fieldOption.description = "Maximum months to keep SmarterLog Files.  -1 means never delete the files.  Be careful when setting this to anything besides -1.";
            fieldOption.defaultValue = "-1";
            results.Add(fieldOption);

            fieldOption = new GlobalUpdateFieldInfoResult();
            fieldOption.name = "LogMaxDays";
            fieldOption.type = "int";
            fieldOption.description = "Maximum days to keep original log files.  -1 means never delete the files.  Be careful when setting this to anything besides -1.  Not advisable to set below 8 days.";
            fieldOption.defaultValue = "-1";
            results.Add(fieldOption);

            fieldOption = new GlobalUpdateFieldInfoResult();
            fieldOption.name = "AccuracyThreshold";
            fieldOption.type = "int";
            fieldOption.description = "Number from 1 to 10 that represents accuracy for user-agent based reports.  10=highest accuracy.  1=fastest speed";
            fieldOption.defaultValue = "7";
            results.Add(fieldOption);

            fieldOption = new GlobalUpdateFieldInfoResult();
            fieldOption.name = "DefaultRowCount";
            fieldOption.type = "int";
            fieldOption.description = "Default number of rows to return on reports";
            fieldOption.defaultValue = "10";
            results.Add(fieldOption);

            fieldOption = new GlobalUpdateFieldInfoResult();
            fieldOption.name = "DefaultReportRangeDays";
            fieldOption.type = "int";
            fieldOption.description = "Default number of days to report on.  This will override every user's setting, so warn your users first.";
            fieldOption.defaultValue = "7";
            results.Add(fieldOption);

            fieldOption = new GlobalUpdateFieldInfoResult();
            fieldOption.name = "ShowCharts";
            fieldOption.type = "bool";
            fieldOption.description = "Whether to show charts in reports || not.  This will override every user's setting, so warn your users first.";
            fieldOption.defaultValue = "true";
            results.Add(fieldOption);

            fieldOption = new GlobalUpdateFieldInfoResult();
            fieldOption.name = "ResolveIPs";
            fieldOption.type = "bool";
            fieldOption.description = "Whether to resolve IPs in reports || not.  This will override every user's setting, so warn your users first.";
            fieldOption.defaultValue = "false";
            results.Add(fieldOption);

            fieldOption = new GlobalUpdateFieldInfoResult();
            fieldOption.name = "AutoGenReports";
            fieldOption.type = "bool";
            fieldOption.description = "Whether to automatically generate reports without requiring a click on [generate reports].  This will override every user's setting, so warn your users first.";
            fieldOption.defaultValue = "false";
            results.Add(fieldOption);

            fieldOption = new GlobalUpdateFieldInfoResult();
            // WizardStep is the one listed field with no check in UpdateAllDomainSettings; its
            // value is only converted when the worker applies it.
            fieldOption.name = "WizardStep";
            fieldOption.type = "int";
            fieldOption.description = "This is used to tell the system what step of the wizard the user has saved up to.";
            fieldOption.defaultValue = "0";
            results.Add(fieldOption);
            res.fields = results.ToArray();
            return res;




        }

        /// <summary>
        /// Worker body run on the background thread. It applies every field to every site, updates
        /// status under the lock as it goes, and always finishes by clearing isRunning, whether it
        /// ends normally or with an exception.
        /// </summary>
        private void UpdateFunction()
        {
            // Sets the same starting values that UpdateAllDomainSettings already wrote before
            // starting this thread.
            using (statusLocker.FullLock())
            {
                status.finishedCount = 0;
                status.isRunning = true;
                status.Message = "Starting update process";
                status.Result = true;
                status.ResultCode = 0;
                status.totalUpdateCount = 0;
            }

            // Names the site in progress so that the catch block can report it; it stays empty if
            // ConfigSite.GetAll itself throws.
            string name = "";
            try
            {
                // The site list is read once, so sites added after this point are not touched in
                // this run.
                ConfigSite[] sites = ConfigSite.GetAll();
                // totalUpdateCount stays 0 until this line, so a poll made just before it reads 0
                // of 0.
                using (statusLocker.FullLock())
                    status.totalUpdateCount = sites.Length;
                foreach (ConfigSite s in sites)
                {
                    // Example: a site named Shop with ID 3 gives "Shop 3".
                    name = s.Name + " " + s.ID;
                    using (statusLocker.FullLock())
                    {
                        // The count is raised before this site's settings change. With 4 sites,
                        // the first reads "Now updating Shop 3.  1/4" while its fields are still
                        // being saved.
                        status.finishedCount++;
                        status.Message = "Now updating " + name + ".  " + status.finishedCount + "/" + status.totalUpdateCount;
                    }
                    // Fields are applied in array order for each site, so a name sent twice is
                    // saved twice and the later value remains.
                    foreach (DomainSettingFieldStruct f in svcGlobalUpdate.fields)
                    {
                        switch (f.name.Trim().ToUpper())
                        {
                            case "SMARTERLOGMAXMONTHS":
                                // Repeats the range check from UpdateAllDomainSettings; the
                                // continue skips to the next field for this site without saving.
                                if (Convert.ToInt32(f.val) < 2 && Convert.ToInt32(f.val) != -1)
                                {
                                    continue;
                                }
                                // Each site-level case loads and saves the site settings on its
                                // own, so three site-level fields mean three loads and three saves
                                // per site.
                                ConfigSiteSettings css1 = s.GetSiteSettings();
                                css1.SmarterLogMaxMonths = Convert.ToInt32(f.val);
                                css1.Save();
                                break;
                            case "LOGMAXDAYS":
                                if (Convert.ToInt32(f.val) < 8 && Convert.ToInt32(f.val) != -1)
                                {
                                    continue;
                                }
                                ConfigSiteSettings css = s.GetSiteSettings();
                                // The value is written to every log location of the site, which is
                                // then saved once.
                                foreach (ConfigLogLocation cll in css.LogLocations)
                                {
                                    cll.MaxDays = Convert.ToInt32(f.val);
                                }
                                css.Save();                               
                                break;                            
                            case "ACCURACYTHRESHOLD":
                                if (Convert.ToInt32(f.val) < 1 || Convert.ToInt32(f.val) > 10)
                                {
                                    continue;
                                }
                                ConfigSiteSettings css2 = s.GetSiteSettings();
                                css2.AccuracyThreshold = Convert.ToInt32(f.val);
                                css2.Save();
                                break;
                            case "DEFAULTROWCOUNT":
                                if (Convert.ToInt32(f.val) < 1)
                                {
                                    continue;
                                }
                                // User-level fields are written to each user of the site, and each
                                // user is saved on its own.
                                ConfigUser[] uas = s.GetUsers();
                                foreach (ConfigUser ua in uas)
                                {
                                    ua.DefaultRowCount = Convert.ToInt32(f.val);
                                    ua.Save();
                                }
                                break;
                            case "DEFAULTREPORTRANGEDAYS":
                                if (Convert.ToInt32(f.val) < 1)
                                {
                                    continue;
                                }
                                // Each user here is saved with the new report range days.
                                uas = s.GetUsers();
                                foreach (ConfigUser ua in uas)
                                {                                    
                                    ua.DefaultReportRangeDays = Convert.ToInt32(f.val);
                                    ua.Save();
                                }
                                break;
                            case "SHOWCHARTS":
                                // uas was declared in the DEFAULTROWCOUNT section; switch sections
                                // share one scope, so later cases reuse the variable and refill it
                                // from GetUsers.
                                uas = s.GetUsers();
                                foreach (ConfigUser ua in uas)
                                {
                                    // Convert.ToBoolean gives false for a null value; any other
                                    // value has already passed bool.TryParse in
                                    // UpdateAllDomainSettings.
                                    ua.ShowCharts = Convert.ToBoolean(f.val);
                                    ua.Save();
                                }
                                break;
                            case "RESOLVEIPS":
                                uas = s.GetUsers();
                                foreach (ConfigUser ua in uas)
                                {
                                    ua.ResolveIPs = Convert.ToBoolean(f.val);
                                    ua.Save();
                                }
                                break;
                            case "AUTOGENREPORTS":
                                uas = s.GetUsers();
                                foreach (ConfigUser ua in uas)
                                {
                                    ua.AutoGenReports = Convert.ToBoolean(f.val);
                                    ua.Save();
                                }
                                break;
                            case "WIZARDSTEP":
                                uas = s.GetUsers();
                                foreach (ConfigUser ua in uas)
                                {
                                    // This value had no check before the run, so text that is not
                                    // a number throws FormatException here and ends the whole run
                                    // through the catch below.
                                    ua.WizardStep = Convert.ToInt32(f.val);
                                    ua.Save();
                                }
                                break;
                        }
                    }
                }


                using (statusLocker.FullLock())
                {
                    // Reached only after every site has been processed; finishedCount is left
                    // equal to totalUpdateCount.
                    svcGlobalUpdate.status.isRunning = false;
                    svcGlobalUpdate.status.Message = "Completed";
                    svcGlobalUpdate.status.Result = true;
                    svcGlobalUpdate.status.ResultCode = 0;
                }
                
            }
            catch (Exception ex)
            {
                // Any exception stops the run at the current site. Settings already saved for
                // earlier sites and fields stay in place. Failure shows only as Result false,
                // since ResultCode stays 0, and Message carries the site name and the exception's
                // full text.
                using (statusLocker.FullLock())
                {
                    svcGlobalUpdate.status.isRunning = false;
                    svcGlobalUpdate.status.Message = "Exception during update: Site " + name + " - " + ex;
                    svcGlobalUpdate.status.Result = false;
                    svcGlobalUpdate.status.ResultCode = 0;
                }
            }
        }
    }
}
