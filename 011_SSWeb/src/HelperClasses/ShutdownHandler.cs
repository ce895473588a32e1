/*
 * On a graceful hosting shutdown, sets the static IsApplicationEnding flag and runs
 * Global.ShutdownRoutine before unregistering; an immediate stop only unregisters.
 */
using System.Web.Hosting;
namespace SSWeb.HelperClasses;
public class ShutdownHandler : IRegisteredObject
{
    public static bool IsApplicationEnding;
    public void Stop(bool immediate)
    {
        if (immediate)
        {
            HostingEnvironment.UnregisterObject(this);
            return;
        }
        IsApplicationEnding = true;
        Global.ShutdownRoutine();
        HostingEnvironment.UnregisterObject(this);
    }
}
