/*
 * Carries one HTTP request into the web application's domain and back. WebRequestData holds what
 * the listener received, and WorkerRequest answers System.Web's questions about it while
 * collecting status, headers and body into a WebResponseData. The constructor splits the raw URL
 * once into path, query, file path and path info. System.Web then calls the Send methods and ends
 * with EndOfRequest, which releases WaitForResponse. The body arrives whole and the response is
 * buffered in memory until the end.
 */
namespace SeldeLin
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Threading;
    using System.Web;
    using Microsoft.Win32.SafeHandles;

    /// <summary>
    /// A request as the listener received it, handed to the web application's domain.
    /// </summary>
    [Serializable]
    public class WebRequestData
    {
        public string Method;
        public string RawUrl;
        public string Protocol;
        public string RemoteAddress;
        public int RemotePort;
        public string LocalAddress;
        public int LocalPort;
        public string[] HeaderNames;
        public string[] HeaderValues;
        /// <summary>
        /// The whole request body, already read by the listener, is handed to System.Web as
        /// preloaded.
        /// </summary>
        public byte[] Body;
    }

    /// <summary>
    /// The response the web application made, handed back to the listener.
    /// </summary>
    [Serializable]
    public class WebResponseData
    {
        /// <summary>
        /// The status stays 200 OK unless System.Web calls SendStatus.
        /// </summary>
        public int Status = 200;
        public string StatusDescription = "OK";
        /// <summary>
        /// Names and values are kept as two parallel lists, index for index, so repeated names such
        /// as Set-Cookie stay separate.
        /// </summary>
        public List<string> HeaderNames = new List<string>();
        public List<string> HeaderValues = new List<string>();
        public byte[] Body;
    }

    /// <summary>
    /// Carries one request into System.Web and collects its response.
    /// </summary>
    public class WorkerRequest : HttpWorkerRequest
    {
        private readonly WebRequestData _request;
        private readonly WebResponseData _response = new WebResponseData();
        private readonly MemoryStream _body = new MemoryStream();
        private readonly ManualResetEvent _done = new ManualResetEvent(false);
        /// <summary>
        /// These are tried in this order for a path ending in a slash, and the first one that
        /// exists on disk is served.
        /// </summary>
        private static readonly string[] DefaultPages = { "Default.aspx", "default.aspx", "index.html", "index.htm" };
        /// <summary>
        /// The path is not readonly because the constructor appends the default page to it.
        /// </summary>
        private string _path;
        private readonly string _query;
        private readonly string _filePath;
        private readonly string _pathInfo;

        public WorkerRequest(WebRequestData request)
        {
            _request = request;
            int q = request.RawUrl.IndexOf('?');
            // Only the path is unescaped and the query keeps its escapes, e.g. "/a%20b/?x=%20"
            // gives the path "/a b/" and the query "x=%20".
            _path = Uri.UnescapeDataString(q < 0 ? request.RawUrl : request.RawUrl.Substring(0, q));
            _query = q < 0 ? "" : request.RawUrl.Substring(q + 1);

            // A folder is served by its default page, as IIS does.
            string page = _path.EndsWith("/") ? Array.Find(DefaultPages, p => File.Exists(Path.Combine(MapPath(_path), p))) : null;
            // When no default page exists, page is null and the path stays as it was, ending in a
            // slash.
            _path += page;

            // "/svc.asmx/Method" is the file "/svc.asmx" with path info "/Method".
            int dot = _path.LastIndexOf('.');
            // A slash is looked for only after the last dot, e.g. in "/svc.asmx/Method" the dot is
            // at 4 and the slash at 9, giving the file path "/svc.asmx" and the path info
            // "/Method". A path with no dot has no path info.
            int slash = dot < 0 ? -1 : _path.IndexOf('/', dot);
            _filePath = slash < 0 ? _path : _path.Substring(0, slash);
            _pathInfo = slash < 0 ? "" : _path.Substring(slash);
        }

        /// <summary>
        /// Waits until System.Web ends the request and returns its response.
        /// </summary>
        public WebResponseData WaitForResponse()
        {
            // This blocks without a timeout until EndOfRequest sets the event, and only then is
            // the body complete.
            _done.WaitOne();
            _response.Body = _body.ToArray();
            return _response;
        }

        public override string GetHttpVerbName() { return _request.Method; }
        public override string GetHttpVersion() { return _request.Protocol; }
        public override string GetRawUrl() { return _request.RawUrl; }
        public override string GetUriPath() { return _path; }
        public override string GetFilePath() { return _filePath; }
        public override string GetPathInfo() { return _pathInfo; }
        public override string GetQueryString() { return _query; }
        public override byte[] GetQueryStringRawBytes() { return System.Text.Encoding.ASCII.GetBytes(_query); }
        public override string GetRemoteAddress() { return _request.RemoteAddress; }
        public override int GetRemotePort() { return _request.RemotePort; }
        public override string GetLocalAddress() { return _request.LocalAddress; }
        public override int GetLocalPort() { return _request.LocalPort; }
        /// <summary>
        /// The application's virtual root and disk root come from the domain System.Web set up, not
        /// from the request.
        /// </summary>
        public override string GetAppPath() { return HttpRuntime.AppDomainAppVirtualPath; }
        public override string GetAppPathTranslated() { return HttpRuntime.AppDomainAppPath; }
        public override string GetFilePathTranslated() { return MapPath(_filePath); }

        public override string GetServerName()
        {
            string host = GetKnownRequestHeader(HeaderHost);
            // The port is cut from the Host header, e.g. "localhost:9999" gives "localhost".
            // Without a Host header the local address is used.
            return string.IsNullOrEmpty(host) ? _request.LocalAddress : host.Split(':')[0];
        }

        public override string MapPath(string virtualPath)
        {
            // The application's virtual root is stripped case-insensitively and the rest is mapped
            // under its disk root. For example, with the app "/shop/" at C:\web, "/shop/a/b.aspx"
            // becomes C:\web\a\b.aspx on Windows. A null path maps to the disk root itself.
            string app = HttpRuntime.AppDomainAppVirtualPath.TrimEnd('/');
            string rel = virtualPath ?? "";
            if (rel.StartsWith(app, StringComparison.OrdinalIgnoreCase))
            {
                rel = rel.Substring(app.Length);
            }
            return Path.Combine(HttpRuntime.AppDomainAppPath, rel.TrimStart('/').Replace('/', Path.DirectorySeparatorChar));
        }

        public override string GetKnownRequestHeader(int index)
        {
            // Known headers are found by their standard name, using the same case-insensitive
            // search as any other header.
            return GetUnknownRequestHeader(GetKnownRequestHeaderName(index));
        }

        public override string GetUnknownRequestHeader(string name)
        {
            // The first header with the name wins, and the result is null when the request has
            // none.
            int i = Array.FindIndex(_request.HeaderNames, n => string.Equals(n, name, StringComparison.OrdinalIgnoreCase));
            return i < 0 ? null : _request.HeaderValues[i];
        }

        public override string[][] GetUnknownRequestHeaders()
        {
            List<string[]> headers = new List<string[]>();
            for (int i = 0; i < _request.HeaderNames.Length; i++)
            {
                // Only headers that System.Web has no known index for are listed here, because it
                // asks for the rest by index.
                if (GetKnownRequestHeaderIndex(_request.HeaderNames[i]) < 0)
                {
                    headers.Add(new string[] { _request.HeaderNames[i], _request.HeaderValues[i] });
                }
            }
            return headers.ToArray();
        }

        /// <summary>
        /// The whole response is sent at once with its length, so Mono must not frame it in chunks: it doesn't for
        /// a CGI gateway.
        /// </summary>
        public override string GetServerVariable(string name) { return name == "GATEWAY_INTERFACE" ? "CGI/1.1" : null; }

        public override byte[] GetPreloadedEntityBody() { return _request.Body; }
        /// <summary>
        /// With the whole body preloaded, System.Web has nothing more to read, so ReadEntityBody
        /// returns 0.
        /// </summary>
        public override bool IsEntireEntityBodyIsPreloaded() { return true; }
        public override int ReadEntityBody(byte[] buffer, int size) { return 0; }

        public override void SendStatus(int statusCode, string statusDescription)
        {
            _response.Status = statusCode;
            _response.StatusDescription = statusDescription;
        }

        public override void SendKnownResponseHeader(int index, string value)
        {
            SendUnknownResponseHeader(GetKnownResponseHeaderName(index), value);
        }

        public override void SendUnknownResponseHeader(string name, string value)
        {
            // Headers are appended without merging, so a header sent twice appears twice in the
            // response.
            _response.HeaderNames.Add(name);
            _response.HeaderValues.Add(value);
        }

        public override void SendResponseFromMemory(byte[] data, int length)
        {
            _body.Write(data, 0, length);
        }

        public override void SendResponseFromFile(string filename, long offset, long length)
        {
            using (FileStream file = new FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            {
                SendResponseFromStream(file, offset, length);
            }
        }

        public override void SendResponseFromFile(IntPtr handle, long offset, long length)
        {
            // The false argument leaves the handle owned by the caller, so disposing the stream
            // does not close it.
            using (FileStream file = new FileStream(new SafeFileHandle(handle, false), FileAccess.Read))
            {
                SendResponseFromStream(file, offset, length);
            }
        }

        private void SendResponseFromStream(Stream file, long offset, long length)
        {
            file.Seek(offset, SeekOrigin.Begin);
            // A negative length means read to the end of the file, e.g. offset 100 of a 1000-byte
            // file reads 900 bytes. The buffer holds the whole range at once.
            byte[] buffer = new byte[length < 0 ? file.Length - offset : length];
            int read = 0, n;
            // Read may return fewer bytes than asked for, so it loops, and if the file ends early
            // only the bytes read are kept.
            while (read < buffer.Length && (n = file.Read(buffer, read, buffer.Length - read)) > 0)
            {
                read += n;
            }
            _body.Write(buffer, 0, read);
        }

        /// <summary>
        /// Nothing is sent early, because the body is kept until WaitForResponse returns it.
        /// </summary>
        public override void FlushResponse(bool finalFlush) { }
        public override void EndOfRequest() { _done.Set(); }
    }
}
