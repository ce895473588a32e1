using System;
using System.Linq;
using System.Web;

namespace SSWeb.HelperClasses
{
    /// <summary>
    /// The signed-in account of a session: the system administrator of AppConfigFile.Settings or a
    /// user of a site (ConfigUser). Flags[0] marks the primary administrator of the account's
    /// site, Flags[1] allows exporting.
    /// </summary>
    [Serializable]
    public class Authentication : AuthenticationBase
    {
        private const string SessionKey = "Authentication";
        private const string ImpersonationSessionKey = "ImpersonatedAccount";

        public Authentication()
        {
            Flags = new bool[2];
            SiteName = string.Empty;
        }

        public int SiteID { get; set; }

        public string SiteName { get; set; }

        public new bool[] Flags
        {
            get { return base.Flags; }
            set { base.Flags = value; }
        }

        /// <summary>
        /// The account the session signed in with; a new unauthenticated one when there is none.
        /// </summary>
        public static Authentication AuthenticatedUser
        {
            get
            {
                HttpContext context = HttpContext.Current;
                if (context == null || context.Session == null)
                    return new Authentication();
                Authentication auth = context.Session[SessionKey] as Authentication;
                if (auth == null)
                {
                    auth = new Authentication();
                    context.Session[SessionKey] = auth;
                }
                return auth;
            }
            set
            {
                HttpContext.Current.Session[SessionKey] = value;
            }
        }

        /// <summary>
        /// The account the pages act for: the impersonated site account of a system administrator,
        /// else the signed-in account.
        /// </summary>
        public static Authentication ActiveAccount
        {
            get
            {
                HttpContext context = HttpContext.Current;
                Authentication impersonated = context?.Session?[ImpersonationSessionKey] as Authentication;
                return impersonated ?? AuthenticatedUser;
            }
            set
            {
                HttpContext.Current.Session[ImpersonationSessionKey] = value;
            }
        }

        public static bool IsImpersonating => HttpContext.Current?.Session?[ImpersonationSessionKey] != null;

        public static bool SystemAdminLoggedIn =>
            AuthenticatedUser.Authenticated && AuthenticatedUser.SecurityLevel == AuthenticationSecurityLevel.SystemAdmin;

        /// <summary>
        /// The user of the active account; null when nobody is signed in.
        /// </summary>
        public static ConfigUser CurrentUser
        {
            get
            {
                Authentication auth = ActiveAccount;
                if (!auth.Authenticated)
                    return null;
                return ConfigUser.GetOne(auth.SiteID, auth.Username, IsImpersonating);
            }
        }

        /// <summary>
        /// Signs in as the system administrator when domain is empty or "admin", else as a user of
        /// the site with that ID or name.
        /// </summary>
        public override bool Authenticate(string domain, string userName, string password)
        {
            Clear();
            domain = (domain ?? string.Empty).Trim();
            userName = (userName ?? string.Empty).Trim();
            password = (password ?? string.Empty).Trim();
            if (domain.Length == 0 || domain.Equals("admin", StringComparison.OrdinalIgnoreCase))
            {
                ConfigSettings settings = AppConfigFile.Settings;
                if (!userName.Equals(settings.RalveLiaAdmin, StringComparison.OrdinalIgnoreCase) || password != settings.RalveLiaPassword.Trim())
                    return false;
                SetAccount(0, string.Empty, settings.RalveLiaAdmin, password, AuthenticationSecurityLevel.SystemAdmin, true);
                return true;
            }

            int siteId;
            ConfigSite site = int.TryParse(domain, out siteId) ? ConfigSite.GetOneNoException(siteId) : ConfigSite.GetOneByName(domain);
            if (site == null)
                return false;
            ConfigUser user = ConfigUser.GetOne(site.ID, userName);
            if (user == null || password != user.Password.Trim())
                return false;
            SetAccount(site, user);
            return true;
        }

        private void SetAccount(ConfigSite site, ConfigUser user)
        {
            AuthenticationSecurityLevel level = user.SecurityLevel.Equals("Admin", StringComparison.OrdinalIgnoreCase) || user.IsSiteOwner
                ? AuthenticationSecurityLevel.DomainAdmin
                : AuthenticationSecurityLevel.User;
            SetAccount(site.ID, site.Name, user.UserName, user.Password.Trim(), level, user.IsSiteOwner);
        }

        /// <summary>
        /// Lets the signed-in system administrator act as a user of a site, its owner when no name
        /// is given; false when there is no such user.
        /// </summary>
        public static bool Impersonate(int siteId, string userName = null)
        {
            ConfigSite site = ConfigSite.GetOneNoException(siteId);
            ConfigUser user = site == null ? null : userName == null ? site.GetUsers().OrderByDescending(u => u.IsSiteOwner).FirstOrDefault() : ConfigUser.GetOne(siteId, userName.Trim());
            if (!SystemAdminLoggedIn || user == null)
                return false;
            Authentication account = new Authentication();
            account.SetAccount(site, user);
            ActiveAccount = account;
            return true;
        }

        private void SetAccount(int siteId, string siteName, string userName, string password, AuthenticationSecurityLevel level, bool primaryAdmin)
        {
            Authenticated = true;
            SiteID = siteId;
            SiteName = siteName;
            Username = userName;
            Password = password;
            SecurityLevel = level;
            Flags = new[] { primaryAdmin, true };
        }

        /// <summary>
        /// Ends the session's impersonation, or with all also the sign-in.
        /// </summary>
        public static void SignOut(bool all)
        {
            HttpContext.Current.Session.Remove(ImpersonationSessionKey);
            if (all)
                HttpContext.Current.Session.Remove(SessionKey);
        }
    }
}
