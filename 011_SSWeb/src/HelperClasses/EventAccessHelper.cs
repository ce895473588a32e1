using RalveLia.Config.Events;
using System; using System.Collections.Generic;
using System.Web;

namespace SSWeb.HelperClasses
{
    /// <summary> Supports additional security on event profiles and groups </summary>
    public static class EventAccessHelper
    {
        /// <summary> Indicates whether or not the user can access the current site </summary>
        public static bool IsSiteAccessible =>
                Authentication.AuthenticatedUser.SecurityLevel == AuthenticationSecurityLevel.DomainAdmin ||
                (Authentication.IsImpersonating &&
                Authentication.ActiveAccount.SecurityLevel == AuthenticationSecurityLevel.DomainAdmin);

        /// <summary> Indicates whether or not the system level is active </summary>
        public static bool IsSystemLevel
        {
            get
            {
                // The level is read from the query string, so it is only a request; AccessLevel
                // and VerifyAccess decide whether it is honored.
                return (HttpContext.Current?.Request.QueryString["level"] != null &&
                HttpContext.Current.Request.QueryString["level"].EqualsInvariant("system"));
            }
        }

        public static bool IsSiteLevel
        {
            get
            {
                return (HttpContext.Current?.Request.QueryString["level"] != null &&
                HttpContext.Current.Request.QueryString["level"].EqualsInvariant("site"));
            }
        }

        /// <summary> Gets the current Access Level Type </summary>
        public static EventEntityBase.AccessLevelType AccessLevel
        {
            get
            {
                // A requested level that the user may not hold falls through to the next one down,
                // ending at user level, so this getter never refuses.
                if (IsSystemLevel && Authentication.SystemAdminLoggedIn)
                {
                    return EventEntityBase.AccessLevelType.SystemLevel;
                }
                // Site level is granted to a domain admin, or to a session impersonating a domain
                // admin account.
                if (IsSiteLevel && IsSiteAccessible)
                {
                    return EventEntityBase.AccessLevelType.SiteLevel;
                }
                return EventEntityBase.AccessLevelType.UserLevel;
            }
        }

        /// <summary> Gets "level=system|site|user" for the current access level, after the given separator ("?" or "&") </summary>
        public static string GetAccessQueryString(string separator) =>
            separator + "level=" + (AccessLevel == EventEntityBase.AccessLevelType.SystemLevel ? "system" : AccessLevel == EventEntityBase.AccessLevelType.SiteLevel ? "site" : "user");

        /// <summary> Gets a list of access levels that the user has permission to view </summary>
        public static List<EventEntityBase.AccessLevelType> AuthAccessLevels
        {
            get
            {
                List<EventEntityBase.AccessLevelType> list = new List<EventEntityBase.AccessLevelType>();
                if (Authentication.SystemAdminLoggedIn)
                {
                    list.Add(EventEntityBase.AccessLevelType.SystemLevel);
                }
                if (IsSiteAccessible)
                {
                    list.Add(EventEntityBase.AccessLevelType.SiteLevel);
                }
                // User level is listed for site-capable users and for authenticated plain users; a
                // system admin who is neither gets no user level here.
                if ((IsSiteAccessible ||
                    (Authentication.ActiveAccount.Authenticated &&
                    Authentication.ActiveAccount.SecurityLevel == AuthenticationSecurityLevel.User))
                    )
                {
                    list.Add(EventEntityBase.AccessLevelType.UserLevel);
                }
                return list;
            }
        }

        /// <summary> Checks default settings for current user, site and system levels </summary>
        public static void CheckDefaultSettings()
        {
            var currentUser = Authentication.CurrentUser;
            if (currentUser == null)
            {
                return;
            }
            // Uses the signed-in identity, not the impersonated account, so impersonating a domain
            // admin does not count here.
            var isAdmin = Authentication.AuthenticatedUser.SecurityLevel == AuthenticationSecurityLevel.DomainAdmin;

            // System admins get system defaults only; the user-level block below is skipped for
            // them.
            if (Authentication.SystemAdminLoggedIn) //Check to make sure default is setup for system level
            {
                EventProfileHandler.CheckForDefault(currentUser, EventEntityBase.AccessLevelType.SystemLevel);
                EventGroupHandler.CheckForDefault(currentUser, EventEntityBase.AccessLevelType.SystemLevel);
            }
            else if (isAdmin) //Check to make sure default is setup for admin level
            {
                EventProfileHandler.CheckForDefault(currentUser, EventEntityBase.AccessLevelType.SiteLevel);
                EventGroupHandler.CheckForDefault(currentUser, EventEntityBase.AccessLevelType.SiteLevel);
            }

            if (!Authentication.SystemAdminLoggedIn) //Check to make sure default is setup for current level
            {
                // A non-admin with an empty user name gets no user-level defaults.
                if (isAdmin || currentUser.UserName.Length > 0)
                {
                    EventProfileHandler.CheckForDefault(currentUser, EventEntityBase.AccessLevelType.UserLevel);
                    EventGroupHandler.CheckForDefault(currentUser, EventEntityBase.AccessLevelType.UserLevel);
                }
            }
        }

        /// <summary> Verifies that the user has access to this view </summary>
        /// <returns> True if they do and false if they don't </returns>
        public static bool VerifyAccess()
        {
            // Unlike AccessLevel, this refuses a requested level the user lacks instead of falling
            // back to user level.
            if (IsSystemLevel && !Authentication.SystemAdminLoggedIn)
            {
                return false;
            }
            if (IsSiteLevel && !IsSiteAccessible)
            {
                return false;
            }
            return true;
        }
    }
}
