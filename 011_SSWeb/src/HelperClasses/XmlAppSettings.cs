using System.Configuration;
namespace SSWeb.HelperClasses;
public static class XmlAppSettings
{
    public static int QueryTimeoutSeconds
    {
        get
        {
            // A missing or non-numeric setting falls back to 600 seconds (ten minutes).
            if (!int.TryParse(ConfigurationManager.AppSettings["SSWeb.QueryTimeoutSeconds"], out var result))
            {
                return 600;
            }
            return result;
        }
    }

    // A missing or non-numeric setting gives level 1: Log.Trace drops messages below it.
    public static int LoggingLevel => int.TryParse(ConfigurationManager.AppSettings["SSWeb.LoggingLevel"], out var result) ? result : 1;
}
