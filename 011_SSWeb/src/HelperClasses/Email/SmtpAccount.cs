using System.Web;
using RalveLia.Config.ConfigFiles;

namespace SSWeb.HelperClasses.Email
{
    /// <summary>
    /// This class contains the information for an smtp account that can be used to send emails
    /// </summary>
    public class SmtpAccount
    {
        public string FromAddress = "";
        public string FromFriendlyName = "";
        public string ServerName = "";
        public int ServerPort = 0;
        public bool UseAuthentication = false;
        public string LoginName = "";
        public string Password = "";
        public bool UseSSL = false;
        /// <summary>
        /// Unlike the other fields, this starts as true.
        /// </summary>
        public bool AllowSiteOverride = true;
    }
}
