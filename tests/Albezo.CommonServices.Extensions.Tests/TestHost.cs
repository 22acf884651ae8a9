/*
 * Runs test scenarios in separate application domains so the code under test reads chosen
 * appSettings and runs its type initializers afresh. Each settings set and kind of domain gets one
 * cached Runner, made by StartApp or StartWeb from a temporary folder holding a generated
 * configuration file. Run and RunWeb send the scenario delegate to that Runner and return its
 * result across the domain boundary. Inside a web scenario, Request builds an HttpContext over a
 * PostRequest worker request that supplies a form POST, cookies and LOGON_USER. Throws and Chain
 * turn exceptions into type names so results stay serializable.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Security;
using System.Text;
using System.Web;
using System.Web.Hosting;

namespace Albezo.Tests
{
    /// <summary>
    /// Test helper: runs a scenario in an application domain of its own, so that the code reads
    /// the given appSettings from its configuration file and its type initializers run afresh.
    /// Run gives a plain domain (App.config); RunWeb an ASP.NET application domain set up as the web
    /// host (xsp4) sets one up: the test's assemblies under bin/, a web.config, and HTTP requests
    /// (query string, url-encoded form body, cookies, server variables) handed to ASP.NET through
    /// a worker request. Scenario results must be serializable.
    /// </summary>
    public static class TestHost
    {
        /// <summary>
        /// Domains are created once per key and kept for the life of the process, so scenarios with
        /// equal settings share static state.
        /// </summary>
        private static readonly ConcurrentDictionary<string, Runner> Hosts = new ConcurrentDictionary<string, Runner>();

        /// <summary>
        /// The "app" and "web" prefixes keep plain and web domains with the same settings apart.
        /// </summary>
        public static T Run<T>(IDictionary<string, string> settings, Func<T> scenario) =>
            Hosts.GetOrAdd("app" + Key(settings), _ => StartApp(settings)).Run(scenario);

        public static T RunWeb<T>(IDictionary<string, string> settings, Func<T> scenario) =>
            Hosts.GetOrAdd("web" + Key(settings), _ => StartWeb(settings)).Run(scenario);

        /// <summary>Starts a request in the web application's domain and makes it HttpContext.Current.</summary>
        public static HttpContext Request(string query, string form = "", string cookies = null, string logonUser = null)
        {
            // Must run inside a RunWeb scenario, where HttpRuntime.AppDomainAppPath names the
            // folder StartWeb created.
            var context = new HttpContext(new PostRequest(HttpRuntime.AppDomainAppPath, query, form, cookies, logonUser));
            // Code that reads HttpContext.Current sees this request, and each later call replaces
            // it.
            HttpContext.Current = context;
            return context;
        }

        /// <summary>The name of the exception type the action throws, or null.</summary>
        public static string Throws(Action action)
        {
            try
            {
                action();
                return null;
            }
            catch (Exception ex)
            {
                // Only the short type name is kept, so a string crosses the domain boundary
                // instead of the exception.
                return ex.GetType().Name;
            }
        }

        /// <summary>Names of the exception and its inner exceptions, outermost first.</summary>
        public static string[] Chain(Exception ex)
        {
            var names = new List<string>();
            for (; ex != null; ex = ex.InnerException)
            {
                names.Add(ex.GetType().Name);
            }

            return names.ToArray();
        }

        /// <summary>
        /// Sorting makes the key independent of dictionary order: {b=2, a=1} and {a=1, b=2} both
        /// give "a=1\nb=2", while null and empty both give "".
        /// </summary>
        private static string Key(IDictionary<string, string> settings) =>
            string.Join("\n", (settings ?? new Dictionary<string, string>()).OrderBy(x => x.Key).Select(x => x.Key + "=" + x.Value));

        private static string Config(IDictionary<string, string> overrides)
        {
            // Starts from the calling domain's own appSettings, so overrides replace or add keys
            // and every other setting is kept.
            var settings = ConfigurationManager.AppSettings.AllKeys.ToDictionary(k => k, k => ConfigurationManager.AppSettings[k]);
            foreach (var pair in overrides ?? new Dictionary<string, string>())
            {
                settings[pair.Key] = pair.Value;
            }

            var config = new StringBuilder("<?xml version=\"1.0\" encoding=\"utf-8\"?><configuration><appSettings>");
            foreach (var pair in settings)
            {
                // Keys and values are escaped so quotes, ampersands and angle brackets stay valid
                // inside the XML attributes.
                config.AppendFormat("<add key=\"{0}\" value=\"{1}\" />", SecurityElement.Escape(pair.Key), SecurityElement.Escape(pair.Value));
            }

            return config.Append("</appSettings></configuration>").ToString();
        }

        private static string TempDirectory()
        {
            // A new GUID-named folder per host keeps hosts from sharing configuration files.
            var root = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "albezo-testhost-" + Guid.NewGuid().ToString("N"))).FullName;
            // The folder is deleted when the test domain unloads; files still locked at that point
            // are left behind rather than failing the unload.
            AppDomain.CurrentDomain.DomainUnload += (s, e) =>
            {
                try { Directory.Delete(root, true); } catch (IOException) { } catch (UnauthorizedAccessException) { }
            };
            return root;
        }

        private static Runner StartApp(IDictionary<string, string> settings)
        {
            var configFile = Path.Combine(TempDirectory(), "app.config");
            File.WriteAllText(configFile, Config(settings));
            // ApplicationBase stays the test folder so the new domain loads the same assemblies,
            // and only the configuration file points at the generated one.
            var domain = AppDomain.CreateDomain(
                "scenario",
                null,
                new AppDomainSetup { ApplicationBase = AppDomain.CurrentDomain.BaseDirectory, ConfigurationFile = configFile });
            // Runner derives from MarshalByRefObject, so a proxy into the new domain is returned.
            return (Runner)domain.CreateInstanceAndUnwrap(typeof(Runner).Assembly.FullName, typeof(Runner).FullName);
        }

        private static Runner StartWeb(IDictionary<string, string> settings)
        {
            var root = TempDirectory();
            var bin = Directory.CreateDirectory(Path.Combine(root, "bin")).FullName;
            // Only the files at the top of the base directory are copied, which puts the test
            // assemblies, including Runner's, under bin/ where ASP.NET loads them.
            foreach (var file in Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory))
            {
                File.Copy(file, Path.Combine(bin, Path.GetFileName(file)));
            }

            File.WriteAllText(Path.Combine(root, "web.config"), Config(settings));
            // The virtual root "/" maps to the temporary folder, and the returned Runner lives in
            // the ASP.NET domain.
            return (Runner)ApplicationHost.CreateApplicationHost(typeof(Runner), "/", root);
        }

        public sealed class Runner : MarshalByRefObject
        {
            /// <summary>
            /// The delegate and its captured values are serialized into the domain, and the result
            /// is serialized back.
            /// </summary>
            public T Run<T>(Func<T> scenario) => scenario();

            /// <summary>
            /// A null lifetime lease keeps the cached proxy in Hosts from being disconnected after
            /// it sits idle.
            /// </summary>
            public override object InitializeLifetimeService() => null;
        }

        private sealed class PostRequest : SimpleWorkerRequest
        {
            private readonly string _root;
            private readonly byte[] _body;
            private readonly string _cookies;
            private readonly string _logonUser;

            /// <summary>
            /// The page name and the StringWriter only satisfy the base constructor, and the
            /// response output written there is discarded.
            /// </summary>
            public PostRequest(string root, string query, string form, string cookies, string logonUser)
                : base("/", root, "service.asmx", query, new StringWriter())
            {
                _root = root;
                // The url-encoded form text becomes the request body as UTF-8 bytes; an empty form
                // gives a zero-length body.
                _body = Encoding.UTF8.GetBytes(form);
                _cookies = cookies;
                _logonUser = logonUser;
            }

            /// <summary>
            /// Reporting POST, together with the url-encoded content type, makes ASP.NET parse the
            /// body into Request.Form.
            /// </summary>
            public override string GetHttpVerbName() => "POST";

            public override string GetKnownRequestHeader(int index)
            {
                switch (index)
                {
                    case HeaderContentType: return "application/x-www-form-urlencoded";
                    // Content-Length is the byte count of the body, which can differ from the
                    // form's character count.
                    case HeaderContentLength: return _body.Length.ToString();
                    // A null cookie string means the request carries no Cookie header.
                    case HeaderCookie: return _cookies;
                    case HeaderAcceptLanguage: return "en-US,en;q=0.8";
                    default: return base.GetKnownRequestHeader(index);
                }
            }

            /// <summary>
            /// LOGON_USER comes from the constructor, and every other variable from the base
            /// request.
            /// </summary>
            public override string GetServerVariable(string name) => name == "LOGON_USER" ? _logonUser : base.GetServerVariable(name);

            public override byte[] GetPreloadedEntityBody() => _body;

            /// <summary>
            /// The whole body is preloaded, so ASP.NET never asks the worker request to read more.
            /// </summary>
            public override bool IsEntireEntityBodyIsPreloaded() => true;

            /// <summary>
            /// Maps paths under the temporary root: "/bin/x.dll" becomes root/bin/x.dll.
            /// </summary>
            public override string MapPath(string virtualPath) => Path.Combine(_root, virtualPath.TrimStart('/'));
        }
    }
}
