using System;
using System.Web;
using System.Web.SessionState;

namespace EvbeDex.Web
{
    /// <summary>
    /// Reads and writes the values the browser keeps in the shell's hash cookie (subkeys of
    /// STHashCookie, such as TopBarSection).
    /// </summary>
    public static class CookieParser
    {
        public const string HashCookieName = "STHashCookie";

        /// <summary>
        /// Prefix of the hash values that hold a section tree's open nodes.
        /// </summary>
        public const string TreeTogglePrefix = "t_";

        public static string GetCookieHashValue(HttpRequest request, string key)
        {
            HttpCookie cookie = request.Cookies[HashCookieName];
            return cookie == null ? null : cookie[key];
        }

        public static void SetCookieHashValue(HttpContext context, string key, string value)
        {
            HttpCookie cookie = ModifyValueInCookie(context.Request, HashCookieName, key, value);
            context.Response.Cookies.Set(cookie);
        }

        /// <summary>
        /// A copy of the named cookie with key set to value, to be sent back with the response.
        /// </summary>
        public static HttpCookie ModifyValueInCookie(HttpRequest request, string cookieName, string key, string value)
        {
            HttpCookie existing = request.Cookies[cookieName];
            HttpCookie cookie = new HttpCookie(cookieName) { Path = WebPath.VirtualAppPath.Length > 0 ? WebPath.VirtualAppPath : "/" };
            if (existing != null)
                foreach (string k in existing.Values.AllKeys)
                    if (k != null)
                        cookie[k] = existing[k];
            cookie[key] = value;
            return cookie;
        }

        /// <summary>
        /// Copies the tree toggle values of the hash cookie into the session, where the section
        /// trees read which nodes to open.
        /// </summary>
        public static void ParseTreeToggle(HttpRequest request, HttpSessionState session)
        {
            HttpCookie cookie = request.Cookies[HashCookieName];
            if (cookie == null || session == null)
                return;
            foreach (string key in cookie.Values.AllKeys)
                if (key != null && key.StartsWith(TreeTogglePrefix, StringComparison.Ordinal))
                    session[key] = cookie[key];
        }
    }
}
