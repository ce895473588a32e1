/*
 * Appends one line per call to App_Data/Config/ActivationLog.txt under the application's physical
 * path, and swallows any I/O error so callers never see it.
 */
using System.IO;
namespace SSWeb.HelperClasses.Utility;
public static class ActivationLogger
{
    public static void Log(string operationLog)
    {
        try
        {
            using StreamWriter streamWriter = new StreamWriter(Path.Combine(EvbeDex.Web.WebPath.PhysicalAppPath, "App_Data", "Config", "ActivationLog.txt"), append: true);
            streamWriter.WriteLine(operationLog);
            streamWriter.Flush();
            streamWriter.Close();
        }
        catch
        {
        }
    }
}
