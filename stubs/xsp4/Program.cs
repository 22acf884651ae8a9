// Stand-in for xsp4, Mono's ASP.NET web server. Debian's mono-xsp4 4.2 does not start on Mono 6.8: its xsp4.exe
// refers to TLS types (Mono.Security.Protocol.Tls) that Mono.Security no longer holds, so the type of its server
// fails to load. This host takes the same command line (--port, --address, --root; --nonstop is accepted), creates
// the ASP.NET application domain for the root folder (System.Web's ApplicationHost: web.config, bin/, page
// compilation; this assembly is copied into its bin/ for that) and hands each request that System.Net's HttpListener receives to HttpRuntime.ProcessRequest.
// Plain HTTP only.
using System;
using System.Globalization;
using System.IO;
using System.Net;
using System.Threading;
using System.Web;
using System.Web.Hosting;

namespace Xsp4
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            var port = 8080;
            var address = "0.0.0.0";
            var root = Directory.GetCurrentDirectory();
            for (var i = 0; i < args.Length; i++)
            {
                switch (args[i])
                {
                    case "--port": port = int.Parse(args[++i], CultureInfo.InvariantCulture); break;
                    case "--address": address = args[++i]; break;
                    case "--root": root = Path.GetFullPath(args[++i]); break;
                    // --nonstop is accepted and ignored, because this host never reads the console
                    // and sleeps forever after starting. Without --nonstop, xsp4 stops when Enter
                    // is pressed.
                    case "--nonstop": break;
                    // Any option not listed here, such as xsp4's HTTPS or applications settings,
                    // prints the usage line and exits with 1. xsp4 itself accepts many more
                    // options.
                    default:
                        Console.Error.WriteLine("usage: xsp4 [--port N] [--address A] [--root DIR] [--nonstop]");
                        return 1;
                }
            }

            // The application's domain loads this host's own assembly from the site's bin/.
            var bin = Directory.CreateDirectory(Path.Combine(root, "bin")).FullName;
            var self = typeof(Program).Assembly.Location;
            File.Copy(self, Path.Combine(bin, Path.GetFileName(self)), true);

            var prefix = string.Format(CultureInfo.InvariantCulture, "http://{0}:{1}/", address == "0.0.0.0" ? "+" : address, port);
            var host = (Host)ApplicationHost.CreateApplicationHost(typeof(Host), "/", root);
            host.Start(prefix);
            Console.WriteLine("Listening on address: {0}", address);
            Console.WriteLine("Root directory: {0}", root);
            Console.WriteLine("Listening on port: {0}", port);
            Thread.Sleep(Timeout.Infinite);
            return 0;
        }
    }

    /// <summary>Lives in the application's domain: listens and runs each request through ASP.NET.</summary>
    public sealed class Host : MarshalByRefObject
    {
        private HttpListener _listener;

        public void Start(string prefix)
        {
            _listener = new HttpListener();
            _listener.Prefixes.Add(prefix);
            _listener.Start();
            new Thread(Listen) { IsBackground = true }.Start();
        }

        public override object InitializeLifetimeService() => null;

        private void Listen()
        {
            while (_listener.IsListening)
            {
                var context = _listener.GetContext();
                ThreadPool.QueueUserWorkItem(_ => HttpRuntime.ProcessRequest(new ListenerWorkerRequest(context)));
            }
        }
    }

    /// <summary>One HTTP request of the listener, as ASP.NET reads and answers it.</summary>
    internal sealed class ListenerWorkerRequest : HttpWorkerRequest
    {
        private readonly HttpListenerContext _context;
        private readonly HttpListenerRequest _request;
        private readonly HttpListenerResponse _response;

        public ListenerWorkerRequest(HttpListenerContext context)
        {
            _context = context;
            _request = context.Request;
            _response = context.Response;
        }

        public override string GetUriPath() => _request.Url.AbsolutePath;

        public override string GetQueryString() => _request.Url.Query.TrimStart('?');

        public override string GetRawUrl() => _request.RawUrl;

        public override string GetHttpVerbName() => _request.HttpMethod;

        public override string GetHttpVersion() => "HTTP/" + _request.ProtocolVersion;

        public override string GetRemoteAddress() => _request.RemoteEndPoint.Address.ToString();

        public override int GetRemotePort() => _request.RemoteEndPoint.Port;

        public override string GetLocalAddress() => _request.LocalEndPoint.Address.ToString();

        public override int GetLocalPort() => _request.LocalEndPoint.Port;

        public override string GetAppPath() => HttpRuntime.AppDomainAppVirtualPath;

        public override string GetAppPathTranslated() => HttpRuntime.AppDomainAppPath;

        // A path such as /Service.asmx/Method names the file /Service.asmx and the path info /Method.
        public override string GetFilePath() => SplitPath()[0];

        public override string GetFilePathTranslated() => MapPath(GetFilePath());

        public override string GetPathInfo() => SplitPath()[1];

        private string[] SplitPath()
        {
            var path = GetUriPath();
            var segments = path.Split('/');
            for (var i = 1; i < segments.Length - 1; i++)
            {
                var prefix = string.Join("/", segments, 0, i + 1);
                if (File.Exists(MapPath(prefix)))
                {
                    return new[] { prefix, path.Substring(prefix.Length) };
                }
            }

            return new[] { path, string.Empty };
        }

        public override string MapPath(string virtualPath)
        {
            var relative = virtualPath.StartsWith(GetAppPath(), StringComparison.Ordinal) ? virtualPath.Substring(GetAppPath().Length) : virtualPath;
            return Path.Combine(HttpRuntime.AppDomainAppPath, relative.TrimStart('/').Replace('/', Path.DirectorySeparatorChar));
        }

        public override string GetKnownRequestHeader(int index) => _request.Headers[GetKnownRequestHeaderName(index)];

        public override string GetUnknownRequestHeader(string name) => _request.Headers[name];

        public override string[][] GetUnknownRequestHeaders()
        {
            var headers = new string[_request.Headers.Count][];
            for (var i = 0; i < headers.Length; i++)
            {
                headers[i] = new[] { _request.Headers.GetKey(i), _request.Headers.Get(i) };
            }

            return headers;
        }

        /// <summary>
        /// SERVER_SOFTWARE is a fixed string, and every other server variable returns null.
        /// </summary>
        public override string GetServerVariable(string name) => name == "SERVER_SOFTWARE" ? "xsp4 stand-in" : null;

        public override byte[] GetPreloadedEntityBody() => null;

        public override int ReadEntityBody(byte[] buffer, int size) => _request.InputStream.Read(buffer, 0, size);

        public override void SendStatus(int statusCode, string statusDescription)
        {
            _response.StatusCode = statusCode;
            _response.StatusDescription = statusDescription;
        }

        public override void SendKnownResponseHeader(int index, string value) => SendUnknownResponseHeader(GetKnownResponseHeaderName(index), value);

        public override void SendUnknownResponseHeader(string name, string value)
        {
            switch (name)
            {
                case "Content-Length": _response.ContentLength64 = long.Parse(value, CultureInfo.InvariantCulture); break;
                case "Content-Type": _response.ContentType = value; break;
                case "Transfer-Encoding": break;
                default: _response.AddHeader(name, value); break;
            }
        }

        public override void SendResponseFromMemory(byte[] data, int length) => _response.OutputStream.Write(data, 0, length);

        public override void SendResponseFromFile(string filename, long offset, long length)
        {
            using (var file = File.OpenRead(filename))
            {
                SendResponseFromStream(file, offset, length);
            }
        }

        public override void SendResponseFromFile(IntPtr handle, long offset, long length) =>
            throw new NotSupportedException("file handles");

        public override void FlushResponse(bool finalFlush) => _response.OutputStream.Flush();

        public override void EndOfRequest() => _response.Close();

        private void SendResponseFromStream(Stream stream, long offset, long length)
        {
            if (length < 0)
            {
                length = stream.Length - offset;
            }

            stream.Seek(offset, SeekOrigin.Begin);
            var buffer = new byte[64 * 1024];
            while (length > 0)
            {
                var read = stream.Read(buffer, 0, (int)Math.Min(buffer.Length, length));
                if (read <= 0)
                {
                    break;
                }

                _response.OutputStream.Write(buffer, 0, read);
                length -= read;
            }
        }
    }
}
