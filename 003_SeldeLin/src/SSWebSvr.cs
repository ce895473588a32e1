/*
 * Runs the web server as a Windows service. On start it loads the settings and starts a WebServer
 * only when they are enabled; on stop it stops that server and drops it.
 */
namespace SSWebSvr
{
    using System.ServiceProcess;
    using SeldeLin;

    /// <summary>
    /// The web server as a service: serves the web application of Settings.json while running.
    /// </summary>
    public class SSWebSvr : ServiceBase
    {
        private WebServer _server;

        public SSWebSvr()
        {
            this.ServiceName = "SSWebSvr";
        }

        protected override void OnStart(string[] args)
        {
            AppSettings settings = new AppSettings();
            settings.Load();
            if (settings.Data.Enabled)
            {
                _server = new WebServer(settings.Data);
                _server.Start();
            }
        }

        protected override void OnStop()
        {
            // The server is null when the settings were disabled at start, so stop then has
            // nothing to end.
            if (_server != null)
            {
                _server.Stop();
                _server = null;
            }
        }
    }
}
