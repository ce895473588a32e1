/*
 * Logging entry point that takes a message and a numeric level; its body performs no action.
 */
namespace SSWeb.HelperClasses.Utility;
public static class EventLogger
{
    public static void Log(string operationLog, int logLevel)
    {
    }
}
