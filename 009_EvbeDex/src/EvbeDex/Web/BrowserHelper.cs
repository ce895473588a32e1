/*
 * Decides whether the current request comes from a mobile browser. Outside a request it is false;
 * otherwise it is true when the browser capabilities mark a mobile device, or when the user agent
 * contains any listed token, compared ignoring case.
 */
using System.Web;

namespace EvbeDex.Web
{
    /// <summary>
    /// Facts about the browser of the current request.
    /// </summary>
    public static class BrowserHelper
    {
        private static readonly string[] MobileAgents = { "iPhone", "iPod", "iPad", "Android", "Mobile", "BlackBerry", "Windows Phone" };

        public static bool IsMobileBrowser()
        {
            HttpRequest request = HttpContext.Current == null ? null : HttpContext.Current.Request;
            if (request == null)
                return false;
            if (request.Browser != null && request.Browser.IsMobileDevice)
                return true;
            // A missing user agent becomes empty, so no token matches it.
            string agent = request.UserAgent ?? string.Empty;
            foreach (string mobile in MobileAgents)
                if (agent.IndexOf(mobile, System.StringComparison.OrdinalIgnoreCase) >= 0)
                    return true;
            return false;
        }
    }
}
