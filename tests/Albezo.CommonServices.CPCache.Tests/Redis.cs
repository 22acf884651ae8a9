using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Linq;
using StackExchange.Redis;
using Xunit;

// Every test talks to the same redis database (cache.Index in app.config): one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Albezo.CommonServices.CPCache.Tests
{
    /// <summary>A connection of the tests' own to the redis database that MemCache uses, to look at what it wrote.</summary>
    static class Redis
    {
        static readonly Lazy<ConnectionMultiplexer> Connection = new Lazy<ConnectionMultiplexer>(() => ConnectionMultiplexer.Connect(ConfigurationManager.AppSettings["cache.Servers"]));

        public static IDatabase Db => Connection.Value.GetDatabase(int.Parse(ConfigurationManager.AppSettings["cache.Index"]));

        static readonly List<string> Regions = new List<string>();

        public static string NewRegion()
        {
            string region = "Test:" + Guid.NewGuid().ToString("N");
            Regions.Add(region);
            return region;
        }

        /// <summary>Deletes the regions that the tests made.</summary>
        public static void DropRegions()
        {
            foreach (string region in Regions)
            {
                Db.KeyDelete(region);
                Db.SetRemove("ExternalRegions", region);
            }
            Regions.Clear();
        }

        /// <summary>Polls until the condition holds (pub/sub messages arrive asynchronously).</summary>
        public static bool Eventually(Func<bool> condition)
        {
            for (int i = 0; i < 100; i++)
            {
                if (condition()) return true;
                System.Threading.Thread.Sleep(50);
            }
            return condition();
        }
    }

    /// <summary>Base of the test classes: the regions a test made are deleted after it.</summary>
    public abstract class RedisTest : IDisposable
    {
        public void Dispose() => Redis.DropRegions();
    }

    /// <summary>Runs MemCache in an AppDomain of its own whose config file holds the given appSettings
    /// (MemCache reads cache.Enabled once per AppDomain).</summary>
    sealed class Isolated : IDisposable
    {
        readonly AppDomain _domain;
        readonly string _config;

        public Isolated(IDictionary<string, string> settings)
        {
            _config = Path.GetTempFileName();
            File.WriteAllText(_config, "<?xml version=\"1.0\" encoding=\"utf-8\"?><configuration><appSettings>" +
                string.Concat(settings.Select(s => $"<add key=\"{s.Key}\" value=\"{s.Value}\" />")) + "</appSettings></configuration>");
            var setup = new AppDomainSetup { ApplicationBase = AppDomain.CurrentDomain.BaseDirectory, ConfigurationFile = _config };
            _domain = AppDomain.CreateDomain("cache-" + Guid.NewGuid().ToString("N"), null, setup);
            Cache = (IsolatedCache)_domain.CreateInstanceAndUnwrap(typeof(IsolatedCache).Assembly.FullName, typeof(IsolatedCache).FullName);
        }

        public IsolatedCache Cache { get; }

        public void Dispose()
        {
            AppDomain.Unload(_domain);
            File.Delete(_config);
        }
    }

    /// <summary>Runs inside the isolated AppDomain.</summary>
    public sealed class IsolatedCache : MarshalByRefObject
    {
        public string Configuration()
        {
            try
            {
                CacheConfiguration c = MemCache.GetConfiguration();
                return string.Join(",", c.RedisConfigurationOptions.EndPoints.Select(e => e.ToString())) + "|" + c.CacheIndex + "|" +
                    c.RedisConfigurationOptions.ChannelPrefix + "|" + string.Join(",", c.DisabledRegions);
            }
            catch (ConfigurationErrorsException e)
            {
                return "error: " + e.Message;
            }
        }

        public string PutThenGet(string region)
        {
            MemCache<string>.CachePut("key", "value", region, synchronous: true);
            return MemCache<string>.CacheGet("key", region) ?? "<null>";
        }

        public long ObjectCount(string region) => MemCache.GetObjectCount(region);

        public int OutOfProcessRegionCount() => MemCache.GetOutOfProcessRegions().Count();

        public string CreateBatch()
        {
            try
            {
                new MemCacheBatch().CreateBatch();
                return "created";
            }
            catch (ConfigurationErrorsException e)
            {
                return "error: " + e.Message;
            }
        }
    }
}
