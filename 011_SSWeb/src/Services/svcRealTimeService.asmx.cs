/*
 * Offers a session-enabled, script-callable GetUpdates method; as written, it returns a new
 * GetUpdatesResult holding only its field defaults, whatever key is passed. The private helpers
 * read and write the Session entry LastRealTimeUpdate and fill a result from a key.
 */
#region Using Directives

using System;

using System.Web;
using System.Web.Services;
using System.Net.Mail;
using System.Data.SqlClient;
using System.Security.AccessControl;
using System.Security.Principal;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json;

using RalveLia.Config.ConfigFiles;


using RalveLia.Config;
using EvbeDex.Common;
using EvbeDex.Web;

using EvbeDex.HyperControls;
using SSWeb.HelperClasses;
using System.Web.Hosting;
using System.Web.Util;
using EvbeDex.Common.Attributes;

#endregion

namespace SSWeb.Services
{
    [System.Web.Script.Services.ScriptService]
    [WebService(Namespace = "http://tempuri.org/")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [System.Web.Script.Services.GenerateScriptType(typeof(GetUpdatesResult))]
    [WebServiceNoDocument]
    public class svcRealTimeService : System.Web.Services.WebService
    {
        [WebMethod(true)]
        public GetUpdatesResult GetUpdates(string realTimeUpdateKey )
        {
            #region "Check Real Time Updates"
            GetUpdatesResult res = new GetUpdatesResult();
            return res;
            #endregion 
        }



        /// <summary>
        /// When the key has a value, this copies the key and GetFolderInfo's number into res. It
        /// then refreshes Session["LastRealTimeUpdate"] only if the stored time is more than five
        /// minutes old: with a time stored at minute 0, a call at minute 4 leaves it and a call at
        /// minute 6 replaces it with the current UTC time.
        /// </summary>
        private void CheckForFolderUpdates(string realTimeUpdateKey, GetUpdatesResult res)
        {
            #region "Check for folder updates"
            if (realTimeUpdateKey.HasValue())
            {

                res.realTimeUpdateKey = realTimeUpdateKey;
                res.realTimeUpdateVal =   GetFolderInfo(realTimeUpdateKey);


                DateTime lastUpdate = DateTime.MinValue;
                // A missing entry leaves DateTime.MinValue, so the first call in a session always
                // stores the current time.
                if (Session["LastRealTimeUpdate"] != null)
                {
                    lastUpdate = (DateTime)Session["LastRealTimeUpdate"];
                }
                string guid = (string)HttpContext.Current.Session["guid"];

                if (lastUpdate.AddMinutes(5) < DateTime.UtcNow)
                {
                    Session["LastRealTimeUpdate"] = DateTime.UtcNow;

                }

            }
            #endregion
        }
        private long GetFolderInfo(string realtimekey)
        {
            long key = 0;
            return key;



        }
        private void CheckForAlerts(GetUpdatesResult res)
        {
            #region "Check for Alerts"



            #endregion    
        }
        
    }
    /// <summary>
    /// Result object serialized to script callers; sessionTimeoutMessage is the only string field
    /// that starts as null, while the others start empty.
    /// </summary>
    public class GetUpdatesResult
    {
        public bool notLoggedIn = false;
        public String realTimeUpdateKey = "";
        public long realTimeUpdateVal = 0;
        public string sessionTimeoutMessage;
        public string reminderText = "";
        public string showReminderPopup = "";
        public string username = "";
    }

}
