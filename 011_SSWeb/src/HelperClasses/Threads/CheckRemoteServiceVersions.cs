/*
 * Singleton background job. After a three-second delay it walks every configured server, skips
 * inactive ones, and compares each active server's reported service version with this assembly's
 * version. The loop ends at the first server whose first three version parts differ. An error for
 * a single server is swallowed so that the remaining servers are still checked. Only failures
 * outside the loop are logged.
 */
using System;
using System.Reflection;
using System.Threading;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.Utility.Logging;
using EvbeDex.Common.ExtensionMethods;
using SSWeb.HelperClasses.Utility; using Log = RalveLia.Config.Utility.Logging.Log;

namespace SSWeb.HelperClasses.Threads;
public class CheckRemoteServiceVersions : BackgroundProcessThread
{
    private static readonly object Mainobjectlocker = new object();

    private static CheckRemoteServiceVersions _mainobject;

    protected override ThreadStart TS => ThreadFunc;

    private CheckRemoteServiceVersions()
    {
        Name = "CheckRemoteServiceVersions";
    }

    /// <summary>
    /// Lazily creates the one instance under a lock, so concurrent callers share it and Start's
    /// single-thread rule holds across the whole application.
    /// </summary>
    public static CheckRemoteServiceVersions GetInstance()
    {
        using (Mainobjectlocker.FullLock())
        {
            if (_mainobject == null)
            {
                _mainobject = new CheckRemoteServiceVersions();
            }
            return _mainobject;
        }
    }

    private void ThreadFunc()
    {
        try
        {
            Thread.Sleep(3000);
            foreach (ConfigServer item in ConfigServer.GetAll())
            {
                try
                {
                    if (!ServiceCheck.IsServerActive(item.ID))
                    {
                        continue;
                    }
                    RalveLia.Config.Remoting.Interfaces.IServiceOperations serverOperationsObject = QueryHelperFunctions.GetServerOperationsObject(item.IP);
                    RalveLia.Config.Remoting.POCO.ServerMetrics serverMetrics;
                    // The remote metrics call is wrapped in a RemotingTracker scope, as the other
                    // remote calls in this code are.
                    using (new EvbeDex.Common.IO.Logging.RemotingTracker())
                    {
                        serverMetrics = serverOperationsObject.GetServerMetrics("");
                    }
                    Version serviceVersion = serverMetrics.ServiceVersion;
                    Version version = Assembly.GetExecutingAssembly().GetName().Version;
                    if (serviceVersion.ToString(3) != version.ToString(3))
                    {
                        break;
                    }
                }
                catch
                {
                }
            }
        }
        catch (Exception ex)
        {
            Log.SSWeb.AddException(ex);
        }
    }
}
