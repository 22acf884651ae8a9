using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Web;
using System.Web.Hosting;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Xml;
using Albezo.CommonServices;
using Albezo.CommonServices.CPCache;
using Xunit;

// One ASP.NET application domain for all tests; the cache and the thread culture are shared: one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Albezo.Controls.Tests
{
    /// <summary>
    /// Test helper: an ASP.NET application domain set up as the example site (014_AlbezoControls/example: its pages
    /// and web.config, this test's assemblies as bin/), as the web host sets one up. A scenario page (a method of
    /// Scenarios, by name) goes through a page's whole life; a path of the site goes through HttpRuntime. No SQL
    /// Server: before each request the cache holds the unilingual setting ("All") and Utility holds the HTML white
    /// list, as a read of the database leaves them; GlobalDebug is on, so strings are the placeholders X-&lt;id&gt;.
    /// </summary>
    internal static class WebHost
    {
        public const string Desktop = "Mozilla/5.0 (X11; Linux x86_64; rv:115.0) Gecko/20100101 Firefox/115.0";
        public const string Phone = "Mozilla/5.0 (iPhone; CPU iPhone OS 16_0 like Mac OS X) Mobile/15E148";

        private static Runner _site;

        private static Runner Site => _site ?? (_site = StartSite());

        /// <summary>The HTML a page holding the scenario's controls renders.</summary>
        public static string Render(string scenario, string userAgent = Desktop) => Encoding.UTF8.GetString(Site.Render(scenario, userAgent));

        /// <summary>What the site answers for one of its paths.</summary>
        public static string Fetch(string path, string query = "") => Encoding.UTF8.GetString(Site.Fetch(path, query));

        private static Runner StartSite()
        {
            var example = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "014_AlbezoControls", "example"));
            var root = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "albezo-webcontrols-" + Guid.NewGuid().ToString("N"))).FullName;
            AppDomain.CurrentDomain.DomainUnload += (s, e) =>
            {
                try { Directory.Delete(root, true); } catch (IOException) { }
            };
            foreach (var file in Directory.GetFiles(example, "*.as?x", SearchOption.AllDirectories))
            {
                var target = Path.Combine(root, file.Substring(example.Length + 1));
                Directory.CreateDirectory(Path.GetDirectoryName(target));
                File.Copy(file, target);
            }

            var bin = Directory.CreateDirectory(Path.Combine(root, "bin")).FullName;
            foreach (var file in Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory))
            {
                File.Copy(file, Path.Combine(bin, Path.GetFileName(file)));
            }

            // The example's web.config, with placeholder strings and a Redis database of the tests' own.
            var config = new XmlDocument();
            config.Load(Path.Combine(example, "web.config"));
            SetAppSetting(config, "GlobalDebug", "true");
            SetAppSetting(config, "cache.Index", "8");
            SetAppSetting(config, "cache.ChannelPrefix", "WebControlsTests");
            config.Save(Path.Combine(root, "web.config"));

            return (Runner)ApplicationHost.CreateApplicationHost(typeof(Runner), "/", root);
        }

        private static void SetAppSetting(XmlDocument config, string key, string value)
        {
            var node = (XmlElement)config.SelectSingleNode("/configuration/appSettings/add[@key='" + key + "']");
            if (node == null)
            {
                node = config.CreateElement("add");
                node.SetAttribute("key", key);
                config.SelectSingleNode("/configuration/appSettings").AppendChild(node);
            }

            node.SetAttribute("value", value);
        }
    }

    /// <summary>Lives in the site's application domain and runs its requests.</summary>
    public sealed class Runner : MarshalByRefObject
    {
        /// <summary>The page's answer; an exception comes back as its text (System.Web's exceptions do not cross domains).</summary>
        public byte[] Render(string scenario, string userAgent)
        {
            var request = new TestRequest("test.aspx", string.Empty, userAgent);
            var context = new HttpContext(request);
            HttpContext.Current = context;
            try
            {
                AsAfterDatabaseRead();
                IHttpHandler page = new ScenarioPage(scenario);
                page.ProcessRequest(context);
                context.Response.Flush();
                return request.Body;
            }
            catch (Exception ex)
            {
                return Encoding.UTF8.GetBytes("Exception: " + ex);
            }
        }

        public byte[] Fetch(string path, string query)
        {
            var request = new TestRequest(path.TrimStart('/'), query, WebHost.Desktop);
            AsAfterDatabaseRead();
            HttpRuntime.ProcessRequest(request);
            request.Finished.WaitOne(TimeSpan.FromMinutes(5));
            return request.Body;
        }

        /// <summary>
        /// What a read of SQL Server leaves: Globalization's unilingual setting ("All": every language) in the cache,
        /// Utility's white list of HTML that passes ConvToHTML (ServerSettings.HTMLWhiteList) loaded.
        /// </summary>
        private static void AsAfterDatabaseRead()
        {
            "All".CachePut(CacheKeys.Unilingual, CacheRegion.Strings, null, false, false, CacheSerializer.None);
            typeof(Utility).GetField("_htmlPublicWhiteList", BindingFlags.NonPublic | BindingFlags.Static)
                .SetValue(null, new Dictionary<string, string> { { "&lt;br&gt;", "<br>" } });
        }

        public override object InitializeLifetimeService() => null;
    }

    /// <summary>A page with a form, filled by the Scenarios method of the given name when it initializes.</summary>
    public sealed class ScenarioPage : Page
    {
        private readonly string _scenario;

        public ScenarioPage(string scenario)
        {
            _scenario = scenario;
        }

        public HtmlForm Body { get; } = new HtmlForm { ID = "form1" };

        /// <summary>Set by a scenario that answers with something else than the page.</summary>
        public bool RenderNothing { get; set; }

        protected override void Render(HtmlTextWriter writer)
        {
            if (!RenderNothing)
            {
                base.Render(writer);
            }
        }

        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);
            Controls.Add(Body);
            typeof(Scenarios).GetMethod(_scenario).Invoke(null, new object[] { this });
        }
    }

    /// <summary>A request of the test's user agent and browser language, whose answer is kept as bytes.</summary>
    internal sealed class TestRequest : SimpleWorkerRequest
    {
        private readonly string _page;
        private readonly string _userAgent;
        private readonly MemoryStream _body = new MemoryStream();

        public TestRequest(string page, string query, string userAgent)
            : base(page, query, new StringWriter())
        {
            _page = page;
            _userAgent = userAgent;
        }

        public ManualResetEvent Finished { get; } = new ManualResetEvent(false);

        public byte[] Body => _body.ToArray();

        public override string GetUriPath() => "/" + _page;

        public override string GetFilePath() => "/" + _page;

        public override string GetPathInfo() => string.Empty;

        public override string GetKnownRequestHeader(int index)
        {
            switch (index)
            {
                case HeaderUserAgent: return _userAgent;
                case HeaderAcceptLanguage: return "en-US,en;q=0.8";
                default: return base.GetKnownRequestHeader(index);
            }
        }

        public override string MapPath(string virtualPath) => Path.Combine(HttpRuntime.AppDomainAppPath, virtualPath.TrimStart('/'));

        public override void SendResponseFromMemory(byte[] data, int length) => _body.Write(data, 0, length);

        public override void EndOfRequest() => Finished.Set();
    }
}
