namespace SeldeLin
{
    using System;
    using System.IO;
    using System.Net;
    using System.Threading;
    using System.Web;
    using System.Web.Hosting;

    /// <summary>
    /// Lives in the web application's domain and runs requests through System.Web.
    /// </summary>
    public class WebHost : MarshalByRefObject
    {
        public override object InitializeLifetimeService()
        {
            return null;
        }

        public WebResponseData Process(WebRequestData request)
        {
            WorkerRequest worker = new WorkerRequest(request);
            HttpRuntime.ProcessRequest(worker);
            return worker.WaitForResponse();
        }

        /// <summary>
        /// Ends the application; its domain then unloads, and the event given is set.
        /// </summary>
        public void Shutdown(ManualResetEvent unloaded)
        {
            AppDomain.CurrentDomain.DomainUnload += delegate { unloaded.Set(); };
            HttpRuntime.UnloadAppDomain();
        }
    }

    /// <summary>
    /// Serves the web application of the settings over HTTP: an HttpListener in front of
    /// System.Web hosting.
    /// </summary>
    public class WebServer
    {
        private readonly AppSettingsData _settings;
        private HttpListener _listener;
        private WebHost _host;

        public WebServer(AppSettingsData settings)
        {
            _settings = settings;
        }

        /// <summary>
        /// Where the application is served, e.g. http://+:9999/.
        /// </summary>
        public string Url
        {
            get { return "http://" + (_settings.BoundIpAddress == "" ? "+" : _settings.BoundIpAddress) + ":" + _settings.BoundPort + _settings.VirtualPath; }
        }

        public void Start()
        {
            _host = CreateHost();
            _listener = new HttpListener();
            _listener.Prefixes.Add(Url);
            _listener.Start();
            new Thread(Listen) { IsBackground = true }.Start(_listener);
        }

        public void Stop()
        {
            if (_listener != null)
            {
                _listener.Close();
                _listener = null;
            }
            if (_host != null)
            {
                // The application ends on a thread of its own, then its domain unloads: wait for
                // that, at most 30 s, without calling into the domain (Mono may crash on a call into
                // a domain that is unloading).
                try
                {
                    ManualResetEvent unloaded = new ManualResetEvent(false);
                    _host.Shutdown(unloaded);
                    unloaded.WaitOne(30000);
                }
                catch (Exception)
                {
                }
                _host = null;
            }
        }

        /// <summary>
        /// Makes the application's domain. System.Web loads the host type there from the web
        /// root's bin folder, so this assembly is copied there first.
        /// </summary>
        private WebHost CreateHost()
        {
            string exe = typeof(WebHost).Assembly.Location;
            string bin = Path.Combine(_settings.ApplicationPath, "bin");
            string copy = Path.Combine(bin, Path.GetFileName(exe));
            if (!File.Exists(copy) || File.GetLastWriteTimeUtc(copy) != File.GetLastWriteTimeUtc(exe))
            {
                Directory.CreateDirectory(bin);
                File.Copy(exe, copy, true);
            }
            string virtualDir = _settings.VirtualPath == "/" ? "/" : _settings.VirtualPath.TrimEnd('/');
            return (WebHost)ApplicationHost.CreateApplicationHost(typeof(WebHost), virtualDir, _settings.ApplicationPath);
        }

        private void Listen(object listener)
        {
            HttpListener httpListener = (HttpListener)listener;
            try
            {
                while (true)
                {
                    ThreadPool.QueueUserWorkItem(Serve, httpListener.GetContext());
                }
            }
            catch (Exception)
            {
                // The listener was closed.
            }
        }

        private void Serve(object state)
        {
            HttpListenerContext context = (HttpListenerContext)state;
            HttpListenerRequest request = context.Request;
            HttpListenerResponse response = context.Response;
            try
            {
                MemoryStream body = new MemoryStream();
                request.InputStream.CopyTo(body);
                WebRequestData data = new WebRequestData
                {
                    Method = request.HttpMethod,
                    RawUrl = request.RawUrl,
                    Protocol = "HTTP/" + request.ProtocolVersion,
                    RemoteAddress = request.RemoteEndPoint.Address.ToString(),
                    RemotePort = request.RemoteEndPoint.Port,
                    LocalAddress = request.LocalEndPoint.Address.ToString(),
                    LocalPort = request.LocalEndPoint.Port,
                    HeaderNames = request.Headers.AllKeys,
                    HeaderValues = Array.ConvertAll(request.Headers.AllKeys, k => request.Headers[k]),
                    Body = body.ToArray(),
                };

                WebHost host = _host;
                WebResponseData result;
                try
                {
                    result = host.Process(data);
                }
                catch (AppDomainUnloadedException)
                {
                    // The application restarted (its bin folder or Web.config changed).
                    lock (this)
                    {
                        if (_host == host)
                        {
                            _host = CreateHost();
                        }
                    }
                    result = _host.Process(data);
                }

                response.StatusCode = result.Status;
                response.StatusDescription = result.StatusDescription;
                for (int i = 0; i < result.HeaderNames.Count; i++)
                {
                    switch (result.HeaderNames[i].ToLowerInvariant())
                    {
                        case "content-length":
                        case "transfer-encoding":
                        case "connection":
                        case "keep-alive":
                            break;
                        case "content-type":
                            response.ContentType = result.HeaderValues[i];
                            break;
                        default:
                            response.Headers.Add(result.HeaderNames[i], result.HeaderValues[i]);
                            break;
                    }
                }
                response.ContentLength64 = result.Body.Length;
                response.OutputStream.Write(result.Body, 0, result.Body.Length);
                response.Close();
            }
            catch (Exception)
            {
                response.Abort();
            }
        }
    }
}
