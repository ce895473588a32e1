/*
 * Logs an unhandled request error after unwrapping one level to its inner exception, and returns
 * the exception that was logged.
 */
using System;
using System.Web;
namespace SSWeb.HelperClasses.Utility;
public static class WebsiteLogger
{
    public static Exception LogWebsiteException(Exception lastError, HttpRequest request)
    {
        Exception ex = lastError.InnerException ?? lastError;
        // Messages ending in " does not exist." are logged through AddException; all others are
        // logged as text that starts with the request path.
        if (ex.Message.EndsWith(" does not exist."))
        {
            RalveLia.Config.Utility.Logging.Log.SSWeb.AddException(ex);
        }
        else
        {
            RalveLia.Config.Utility.Logging.Log.SSWeb.Add($"{request.Url.AbsolutePath}:\r\n{ex}");
        }
        return ex;
    }
}
