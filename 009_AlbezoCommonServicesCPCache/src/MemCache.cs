/*
 * Provides a two-level cache in which Redis holds one hash per region, with item keys as fields,
 * and selected regions also keep a per-process copy in concurrent dictionaries. Each item is
 * stored as a tuple of the value and an absolute expiry in whole seconds (0 for none), serialized
 * with NetDataContractSerializer or Json.NET and optionally gzipped and Base64-encoded. Reads try
 * the in-process copy first, then fall back to Redis and refill the local copy. Writes and
 * removals in in-process regions publish pub/sub messages tagged with a per-process GUID, so other
 * processes drop stale local copies and ignore their own messages. The connection, its
 * configuration and the in-process region list are built lazily from appSettings; when caching is
 * disabled or unreachable, operations become misses or no-ops, and failures are written to the
 * Windows event log.
 */
using System;
using System.Collections;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Configuration;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Text;
using System.Threading.Tasks;

using Newtonsoft.Json;

using Ionic.Zlib;

using StackExchange.Redis;

namespace Albezo.CommonServices.CPCache
{
    public static class MemCache
    {
        /// <summary>
        /// Used when callers pass no serializer; the same choice must be used to write and to read
        /// an item, since the two formats cannot read each other.
        /// </summary>
        internal const CacheSerializer DefaultCacheSerializer = CacheSerializer.NetDataContractSerializer;
        /// <summary>
        /// Name of the Redis set that records each region written by Put outside the in-process
        /// list; read by GetOutOfProcessRegions and pruned by CacheClearRegion.
        /// </summary>
        internal const string ExternalRegions = "ExternalRegions";
        /// <summary>
        /// Writes demand the primary server, while reads prefer a replica and fall back to the
        /// primary.
        /// </summary>
        internal const CommandFlags WriteFlags = CommandFlags.DemandMaster;
        internal const CommandFlags ReadFlags = CommandFlags.PreferSlave;
        internal const string CacheConnectError = "Cannot connect to cache server.";

        /// <summary>
        /// Selects the event log source name used by RaiseMessageToEventLog and
        /// RaiseErrorToEventLog; unlisted values fall back to the main source.
        /// </summary>
        internal enum AlbezoEventSource
        {
            Albezo,
            ReportDesigner,
            SystemManager,
            LegacyInterface,
            CPSQLDependency,
            AlbezoMail,
            CPGuestLicenses,
            AldaNo,
            CPExportPublishing,
            CPControls
        };

        private const string CacheIndexConfigError = "cache.Index: Index cannot be a negative number.";
        private const string CacheServerConfigError = "cache.Servers: Must contain both server name and port number. I.e. redisProd1:6379.";
        /// <summary>
        /// Pub/sub channel carrying "region|processId" messages; the Redis client applies the
        /// configured ChannelPrefix to it.
        /// </summary>
        private const string ClearRegionChannel = "CacheClearRegion";
        /// <summary>
        /// Pub/sub channel carrying "key|region|processId" messages, so a key or region containing
        /// a pipe produces a message the receiver ignores.
        /// </summary>
        private const string RemoveCacheItemChannel = "CacheRemoveItem";

        /// <summary>
        /// Read once in the static constructor; when false, GetConnectionMultiplexer returns null
        /// and every operation becomes a miss or a no-op.
        /// </summary>
        private static readonly bool CacheEnabled;
        /// <summary>
        /// Maps region name to key to a boxed Tuple&lt;T, long&gt;; dictionaries are created only
        /// in InitializeCacheClient for in-process regions, so writes for any other region name are
        /// dropped.
        /// </summary>
        private static readonly ConcurrentDictionary<string, ConcurrentDictionary<string, object>> InprocessCache = new ConcurrentDictionary<string, ConcurrentDictionary<string, object>>();
        /// <summary>
        /// Creating the value reads configuration, registers the in-process regions and connects;
        /// GetConnectionMultiplexer forces it on first use.
        /// </summary>
        private static readonly Lazy<ConnectionMultiplexer> LazyConnectionMutiplexer = new Lazy<ConnectionMultiplexer>(InitializeCacheClient);
        /// <summary>
        /// Holds no useful value; reading it once registers the two pub/sub handlers, which
        /// GetConnectionMultiplexer does only after it has a connected multiplexer.
        /// </summary>
        private static readonly Lazy<object> LazySubscriptionHandlers = new Lazy<object>(InitializeSubscriptionHandlers);
        // ReSharper disable once InconsistentNaming
        private static CacheConfiguration _configurationOptions;
        /// <summary>
        /// Filled only during InitializeCacheClient and read without locking afterwards; before the
        /// connection is first initialized it is empty, so every region counts as out-of-process.
        /// </summary>
        private static readonly ICollection<string> LocalCacheRegions = new HashSet<string>();
        /// <summary>
        /// Random identity stamped on each published message so the handlers can skip messages this
        /// process sent itself.
        /// </summary>
        private static readonly Guid ProcessId = Guid.NewGuid();
        /// <summary>
        /// Lets Json.NET build objects through a non-public parameterless constructor when
        /// deserializing.
        /// </summary>
        private static readonly JsonSerializerSettings SerializerSettingsJson = new JsonSerializerSettings { ConstructorHandling = ConstructorHandling.AllowNonPublicDefaultConstructor };

        static MemCache()
        {
            // TryParse leaves false on failure, so a missing or unparsable setting disables
            // caching.
            bool.TryParse(ConfigurationManager.AppSettings["cache.Enabled"], out CacheEnabled);
        }

        public static void CacheClearRegion(CacheRegion region, bool publish = true)
        {
            // Uses the enum member name, which matches the names InitializeCacheClient registers
            // from CacheRegion.
            CacheClearRegion(region.ToString(), publish);
        }

        public static void CacheClearRegion(string region, bool publish = true)
        {
            if (string.IsNullOrEmpty(region))
            {
                throw new ArgumentNullException("region");
            }

            try
            {
                // Local regions are announced before clearing so other processes drop their
                // copies; the pub/sub handler passes publish false so a received clear is not
                // broadcast again.
                bool isInprocessCacheRegion = LocalCacheRegions.Contains(region);
                if (publish && isInprocessCacheRegion)
                {
                    PublishClearRegion(region);
                }

                if (isInprocessCacheRegion && InprocessCache.TryGetValue(region, out ConcurrentDictionary<string, object> inprocessRegion))
                {
                    inprocessRegion.Clear();
                }

                IDatabase cacheDatabase = GetDatabase();
                if (cacheDatabase == null)
                {
                    return;
                }
                // Deleting the region key removes the whole Redis hash in one step; the async
                // calls are not awaited, so the method can return before the server applies them.
                cacheDatabase.KeyDeleteAsync(region);
                // Only out-of-process regions are listed in ExternalRegions, so only they need
                // removing from that set.
                if (!isInprocessCacheRegion)
                {
                    cacheDatabase.SetRemoveAsync(ExternalRegions, region);
                }
            }
            catch (Exception ex)
            {
                // Errors are logged and swallowed, so callers cannot tell a failed clear from a
                // successful one.
                RaiseErrorToEventLog(AlbezoEventSource.Albezo, EventLogEntryType.Error, ex);
            }
        }

        /// <summary>
        /// The default forceGlobalFlush true publishes the removal and deletes the Redis field;
        /// false in an in-process region only drops this process's copy.
        /// </summary>
        public static bool CacheRemove(string key, CacheRegion region, bool forceGlobalFlush = true)
        {
            return RemoveCacheItem(key, region.ToString(), forceGlobalFlush);
        }

        public static bool CacheRemove(string key, string region, bool forceGlobalFlush = true)
        {
            return RemoveCacheItem(key, region, forceGlobalFlush);
        }

        public static void CacheRemove(IEnumerable<string> keys, CacheRegion region, bool forceGlobalFlush = true)
        {
            // Each key goes through its own call, so each may publish its own message and issue
            // its own synchronous Redis delete.
            foreach (string key in keys)
            {
                RemoveCacheItem(key, region.ToString(), forceGlobalFlush);
            }
        }

        public static CacheConfiguration GetConfiguration()
        {
            // A fresh options instance supplies the library defaults for any numeric setting that
            // is missing or not a number.
            var options = new ConfigurationOptions();

            if (!bool.TryParse(ConfigurationManager.AppSettings["cache.AbortOnConnectFail"], out bool abortOnConnectFail))
            {
                abortOnConnectFail = false;
            }

            if (!int.TryParse(ConfigurationManager.AppSettings["cache.Index"], out int index))
            {
                index = 0;
            }

            if (!int.TryParse(ConfigurationManager.AppSettings["cache.KeepAlive"], out int keepAlive))
            {
                keepAlive = options.KeepAlive;
            }

            if (!int.TryParse(ConfigurationManager.AppSettings["cache.SyncTimeout"], out int syncTimeout))
            {
                syncTimeout = options.SyncTimeout;
            }

            if (!bool.TryParse(ConfigurationManager.AppSettings["cache.LogCacheMisses"], out bool logCacheMisses))
            {
                logCacheMisses = false;
            }

            if (!int.TryParse(ConfigurationManager.AppSettings["cache.ConnectRetry"], out int connectRetry))
            {
                connectRetry = options.ConnectRetry;
            }

            if (!int.TryParse(ConfigurationManager.AppSettings["cache.ConnectTimeout"], out int connectTimeout))
            {
                connectTimeout = options.ConnectTimeout;
            }
            if (!int.TryParse(ConfigurationManager.AppSettings["cache.WriteBuffer"], out int writeBuffer))
            {
                writeBuffer = options.WriteBuffer;
            }

            // Checked before the server list, so a negative index is reported even when
            // cache.Servers is also invalid.
            if (index < 0)
            {
                throw new ConfigurationErrorsException(CacheIndexConfigError);
            }

            string cacheServers = ConfigurationManager.AppSettings["cache.Servers"];
            // A missing service name becomes empty, while a missing password stays null.
            String cacheServiceName = ConfigurationManager.AppSettings["cache.ServiceName"] ?? string.Empty;
            String cachePassword = ConfigurationManager.AppSettings["cache.Password"];

            // The nested initializer sets properties on the RedisConfigurationOptions instance
            // that CacheConfiguration already holds, so that property must be non-null after
            // construction.
            var configurationOptions = new CacheConfiguration
            {
                RedisConfigurationOptions =
                {
                    AbortOnConnectFail = abortOnConnectFail,
                    ChannelPrefix = ConfigurationManager.AppSettings["cache.ChannelPrefix"] ?? "Albezo",
                    ConnectRetry = connectRetry,
                    ConnectTimeout = connectTimeout,
                    KeepAlive = keepAlive,
                    ServiceName = cacheServiceName,
                    SyncTimeout = syncTimeout,
                    Password = cachePassword,
                    WriteBuffer = writeBuffer
                },
                CacheIndex = index,
                LogCacheMisses = logCacheMisses
            };
            if (string.IsNullOrEmpty(cacheServers))
            {
                throw new ConfigurationErrorsException(CacheServerConfigError);
            }
            // Servers are separated by commas or semicolons and each must be host:port;
            // "redis1:6379;redis2:6380" adds two endpoints, while "redis1", "redis1:abc" or a
            // trailing separator (an empty entry) throws.
            foreach (string[] serverConfig in cacheServers.Split(',', ';').Select(cacheServer => cacheServer.Split(':')))
            {
                if (serverConfig.Length != 2 || !int.TryParse(serverConfig[1], out int port))
                {
                    throw new ConfigurationErrorsException(CacheServerConfigError);
                }
                configurationOptions.RedisConfigurationOptions.EndPoints.Add(serverConfig[0], port);
            }
            // Pipe-separated names of regions that stay out-of-process even when their CacheRegion
            // attribute marks them in-process; they are compared with enum member names.
            string disabledRegions = ConfigurationManager.AppSettings["cache.ExternalRegions.Disabled"];
            if (!string.IsNullOrWhiteSpace(disabledRegions))
            {
                configurationOptions.DisabledRegions = disabledRegions.Split('|').ToList();
            }

            return configurationOptions;
        }

        public static IEnumerable<string> GetInProcessRegions()
        {
            // Returns the live set rather than a copy; it stays empty until the connection has
            // been initialized.
            return LocalCacheRegions;
        }

        public static long GetObjectCount(string region)
        {
            if (string.IsNullOrEmpty(region))
            {
                throw new ArgumentNullException("region");
            }

            // Counts only fields in the region's Redis hash, including expired ones until a read
            // or removal deletes them; 0 when there is no database.
            return GetDatabase()?.HashLength(region) ?? 0L;
        }

        public static IEnumerable<string> GetOutOfProcessRegions()
        {
            IDatabase database = GetDatabase();
            if (database == null)
            {
                return new List<string>();
            }
            // Lists the shared ExternalRegions set, which may include regions written by other
            // processes; an empty list when there is no database.
            return database.SetMembers(ExternalRegions).Select(x => x.ToString());
        }

        public static ISubscriber GetSubscriber()
        {
            // Null when caching is disabled or not connected, so callers must null-check the
            // result.
            return GetConnectionMultiplexer()?.GetSubscriber();
        }

        /// <summary>
        /// Single-key read: in-process copy, then the Redis field, then deserialization, expiry
        /// check and local refill. Any failure, including a stored type that does not match T, is
        /// logged and returns default.
        /// </summary>
        internal static T Get<T>(string key, string region, bool decompress = false, CacheSerializer cacheSerializer = DefaultCacheSerializer)
        {
            if (string.IsNullOrEmpty(key))
            {
                throw new ArgumentNullException("key");
            }

            if (string.IsNullOrEmpty(region))
            {
                throw new ArgumentNullException("region");
            }

            try
            {
                bool isInprocessCacheRegion = LocalCacheRegions.Contains(region);
                if (isInprocessCacheRegion && TryGetInprocessCachedItem(region, key, out object inprocessCacheValue))
                {
                    // The local copy holds the tuple itself, not a serialized form, so every
                    // reader in this process gets the same object instance.
                    var inprocessCacheItem = (Tuple<T, long>)inprocessCacheValue;
                    // An expired local copy is removed with publishing, which also deletes the
                    // Redis field, and the read reports a miss instead of going on to Redis.
                    if (IsExpired(inprocessCacheItem))
                    {
                        RemoveCacheItem(key, region, true);
                        return default;
                    }
                    return inprocessCacheItem.Item1;
                }

                IDatabase cacheDatabase = GetDatabase();
                if (cacheDatabase == null)
                {
                    return default;
                }
                RedisValue cachedItem = cacheDatabase.HashGet(region, key, ReadFlags);
                if (!cachedItem.HasValue)
                {
                    return default;
                }
                // The decompress flag and serializer must match what Put used for this item;
                // otherwise deserialization throws and the read is logged and treated as a miss.
                Tuple<T, long> cacheValue = GetDeserializer<T>(cacheSerializer)(cachedItem, decompress);

                if (IsExpired(cacheValue))
                {
                    RemoveCacheItem(key, region, true);
                    return default;
                }

                if (isInprocessCacheRegion)
                {
                    AddUpdateInprocessCachedItem(region, key, cacheValue);
                }

                return cacheValue.Item1;
            }
            catch (Exception ex)
            {
                RaiseErrorToEventLog(AlbezoEventSource.Albezo, EventLogEntryType.Error, ex);
                return default;
            }
        }

        /// <summary>
        /// Batch read that returns an entry for each distinct requested key, with default for
        /// misses and expired items; returns null for an empty key list or on any error.
        /// </summary>
        internal static IDictionary<string, T> Get<T>(IEnumerable<string> keys, string region, bool decompress = false, string prefix = "", CacheSerializer cacheSerializer = DefaultCacheSerializer)
        {
            if (keys == null)
            {
                throw new ArgumentNullException("keys");
            }

            if (string.IsNullOrEmpty(region))
            {
                throw new ArgumentNullException("region");
            }

            if (prefix == null)
            {
                throw new ArgumentNullException("prefix");
            }

            try
            {
                // Keys differing only by case are merged, keeping the first spelling, e.g.
                // ["A","a","b"] becomes ["A","b"].
                var keyList = keys.Distinct(StringComparer.OrdinalIgnoreCase).ToList();
                if (!keyList.Any())
                {
                    return null;
                }

                bool isInprocessCacheRegion = LocalCacheRegions.Contains(region);
                // Pre-seeded with null tuples so every requested key appears in the result even
                // when nothing is found.
                var results = keyList.ToDictionary(x => x, x => (Tuple<T, long>)null);

                // Collects keys answered from the in-process copy so the Redis fetch below can
                // skip them.
                var itemsToRemove = new List<string>();
                if (isInprocessCacheRegion)
                {
                    foreach (string key in keyList)
                    {
                        if (TryGetInprocessCachedItem(region, key, out object inprocessCacheItem))
                        {
                            var typedInprocessCacheItem = (Tuple<T, long>)inprocessCacheItem;
                            // Expired local entries are removed and not added to itemsToRemove, so
                            // they are looked up again in Redis, where that removal has already
                            // deleted the field.
                            if (IsExpired(typedInprocessCacheItem))
                            {
                                RemoveCacheItem(key, region, true);
                                continue;
                            }
                            results[key] = typedInprocessCacheItem;
                            itemsToRemove.Add(key);
                        }
                    }
                }

                IDatabase cacheDatabase = GetDatabase();
                if (cacheDatabase == null)
                {
                    // Without a database, only the in-process hits can be returned and the other
                    // keys map to default.
                    return results.ToDictionary(x => x.Key, x => x.Value != null && !IsExpired(x.Value) ? x.Value.Item1 : default);
                }

                keyList = keyList.Except(itemsToRemove, StringComparer.OrdinalIgnoreCase).ToList();
                if (keyList.Any())
                {
                    // The batched HashGet returns values in the order of the requested fields,
                    // which is what lets index i pair cacheResults with keyList.
                    RedisValue[] cacheResults = cacheDatabase.HashGet(region, keyList.Select(x => (RedisValue)x).ToArray(), ReadFlags);

                    Func<string, bool, Tuple<T, long>> deserializer = GetDeserializer<T>(cacheSerializer);
                    for (int i = 0; i < keyList.Count; i++)
                    {
                        if (cacheResults[i].HasValue)
                        {
                            Tuple<T, long> cacheValue = deserializer(cacheResults[i], decompress);
                            if (IsExpired(cacheValue))
                            {
                                RemoveCacheItem(keyList[i], region, true);
                                continue;
                            }
                            results[keyList[i]] = cacheValue;

                            if (isInprocessCacheRegion)
                            {
                                AddUpdateInprocessCachedItem(region, keyList[i], cacheValue);
                            }
                        }
                    }
                }
                // Null tuples become default; expiry is checked once more on the final values.
                return results.ToDictionary(x => x.Key, x => x.Value != null && !IsExpired(x.Value) ? x.Value.Item1 : default);
            }
            catch (Exception ex)
            {
                RaiseErrorToEventLog(AlbezoEventSource.Albezo, EventLogEntryType.Error, ex);
                return null;
            }
        }

        /// <summary>
        /// Returns only the values, without their keys and in no set order; null when there is no
        /// database, on any error, or when the region has no live items.
        /// </summary>
        internal static IEnumerable<T> GetAll<T>(string region, bool decompress = false, CacheSerializer cacheSerializer = DefaultCacheSerializer)
        {
            var results = new Dictionary<string, Tuple<T, long>>();
            try
            {
                // This check sits inside the try, so an empty region is logged and yields null
                // instead of throwing.
                if (string.IsNullOrEmpty(region))
                {
                    throw new ArgumentNullException("region");
                }

                bool isInprocessCacheRegion = LocalCacheRegions.Contains(region);
                if (isInprocessCacheRegion && InprocessCache.TryGetValue(region, out ConcurrentDictionary<string, object> inprocessRegion))
                {
                    foreach (KeyValuePair<string, object> kvp in inprocessRegion)
                    {
                        // The pattern match skips local entries stored under a different T instead
                        // of failing the whole call.
                        if (kvp.Value is Tuple<T, long> tuple)
                        {
                            if (IsExpired(tuple))
                            {
                                RemoveCacheItem(kvp.Key, region, true);
                                continue;
                            }
                            results[kvp.Key] = tuple;
                        }
                    }
                }

                IDatabase cacheDatabase = GetDatabase();
                if (cacheDatabase == null)
                {
                    return null;
                }

                // Fetches every field name of the Redis hash and drops those already taken from
                // the in-process copy, compared case-insensitively, so each key is deserialized
                // once.
                List<string> redisResults = cacheDatabase.HashKeys(region, ReadFlags).ToStringArray().Except(results.Select(x => x.Key), StringComparer.OrdinalIgnoreCase).ToList();
                if (redisResults.Any())
                {
                    RedisValue[] cacheResults = cacheDatabase.HashGet(region, redisResults.Select(x => (RedisValue)x).ToArray(), ReadFlags);

                    Func<string, bool, Tuple<T, long>> deserializer = GetDeserializer<T>(cacheSerializer);
                    for (int i = 0; i < redisResults.Count; i++)
                    {
                        if (cacheResults[i].HasValue)
                        {
                            Tuple<T, long> cacheValue = deserializer(cacheResults[i], decompress);
                            if (IsExpired(cacheValue))
                            {
                                RemoveCacheItem(redisResults[i], region, true);
                                continue;
                            }
                            results[redisResults[i]] = cacheValue;

                            if (isInprocessCacheRegion)
                            {
                                AddUpdateInprocessCachedItem(region, redisResults[i], cacheValue);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                RaiseErrorToEventLog(AlbezoEventSource.Albezo, EventLogEntryType.Error, ex);
                return null;
            }
            return !results.Any() ? null : results.Select(x => x.Value.Item1);
        }

        internal static void PublishRemoveCacheItem(string key, string region)
        {
            ISubscriber subscriber = GetSubscriber();
            // Not awaited, and a no-op when there is no subscriber; receiving processes drop their
            // local copy of the key, and this process ignores its own message by ProcessId.
            subscriber?.PublishAsync(RemoveCacheItemChannel, string.Format("{0}|{1}|{2}", key, region, ProcessId));
        }

        /// <summary>
        /// Writes one item. In an in-process region it updates the local copy and tells other
        /// processes to drop theirs; otherwise it records the region in ExternalRegions. The
        /// serialized tuple is then stored as a field of the region hash, asynchronously unless
        /// synchronous is true.
        /// </summary>
        internal static void Put<T>(string key, T value, string region, TimeSpan? timeout = null, bool compress = false, bool synchronous = false, CacheSerializer cacheSerializer = DefaultCacheSerializer)
        {
            if (string.IsNullOrEmpty(key))
            {
                throw new ArgumentNullException("key");
            }

            if (value == null)
            {
                throw new ArgumentNullException("value");
            }

            if (string.IsNullOrEmpty(region))
            {
                throw new ArgumentNullException("region");
            }

            try
            {
                // With no database the call returns before touching the in-process copy, so
                // nothing is cached at all while caching is disabled or unreachable.
                IDatabase cacheDatabase = GetDatabase();
                if (cacheDatabase == null)
                {
                    return;
                }

                // Expiry is fixed here: a 10 minute timeout stores the current second plus 600,
                // and a null timeout stores 0 (never expires). No Redis key expiry is set, so
                // expired fields stay in the hash until a read or removal finds them.
                Tuple<T, long> cacheItem = GetCacheItem(value, timeout);

                if (LocalCacheRegions.Contains(region))
                {
                    AddUpdateInprocessCachedItem(region, key, cacheItem);
                    // Other processes drop their stale copy on receipt and reload from Redis on
                    // their next read.
                    PublishRemoveCacheItem(key, region);
                }
                else
                {
                    cacheDatabase.SetAddAsync(ExternalRegions, region, WriteFlags);
                }

                string cachedItem = GetSerializer<T>(cacheSerializer)(cacheItem, compress);
                Task task = cacheDatabase.HashSetAsync(region, new[] { new HashEntry(key, cachedItem) }, WriteFlags);
                if (synchronous)
                {
                    // Waiting surfaces Redis errors in the catch below and ensures the field is
                    // written before returning; otherwise the write finishes in the background and
                    // its outcome is not checked.
                    task.Wait();
                }
            }
            catch (Exception ex)
            {
                RaiseErrorToEventLog(AlbezoEventSource.Albezo, EventLogEntryType.Error, ex);
            }
        }

        /// <summary>
        /// Batch form of Put with the same in-process and ExternalRegions handling; the Redis write
        /// is always left to finish in the background.
        /// </summary>
        internal static void Put<T>(IEnumerable<KeyValuePair<string, T>> values, string region, TimeSpan? timeout = null, bool compress = false, string prefix = "", CacheSerializer cacheSerializer = DefaultCacheSerializer)
        {
            if (values == null)
            {
                throw new ArgumentNullException("values");
            }

            if (string.IsNullOrEmpty(region))
            {
                throw new ArgumentNullException("region");
            }

            if (prefix == null)
            {
                throw new ArgumentNullException("prefix");
            }

            try
            {
                IDatabase cacheDatabase = GetDatabase();
                if (cacheDatabase == null)
                {
                    return;
                }

                // Distinct compares whole key/value pairs, and each item gets its expiry from the
                // same timeout.
                List<KeyValuePair<string, Tuple<T, long>>> cacheValues = values.Distinct().Select(x => new KeyValuePair<string, Tuple<T, long>>(x.Key, GetCacheItem(x.Value, timeout))).ToList();
                if (!cacheValues.Any())
                {
                    return;
                }

                if (LocalCacheRegions.Contains(region))
                {
                    foreach (KeyValuePair<string, Tuple<T, long>> cacheValue in cacheValues)
                    {
                        AddUpdateInprocessCachedItem(region, cacheValue.Key, cacheValue.Value);
                        PublishRemoveCacheItem(cacheValue.Key, region);
                    }
                }
                else
                {
                    cacheDatabase.SetAddAsync(ExternalRegions, region, WriteFlags);
                }

                Func<Tuple<T, long>, bool, string> serializer = GetSerializer<T>(cacheSerializer);
                HashEntry[] keyValuePairs = cacheValues.Select(x => new HashEntry(x.Key, serializer(x.Value, compress))).ToArray();
                // One HashSetAsync call stores all fields of the batch.
                cacheDatabase.HashSetAsync(region, keyValuePairs, WriteFlags);
            }
            catch (Exception ex)
            {
                RaiseErrorToEventLog(AlbezoEventSource.Albezo, EventLogEntryType.Error, ex);
            }
        }

        /// <summary>
        /// Writes a plain message to the Windows event log under the source mapped from iSource,
        /// creating that source in the Albezo log the first time; failures such as lacking rights
        /// to create a source are swallowed.
        /// </summary>
        internal static void RaiseMessageToEventLog(AlbezoEventSource iSource, EventLogEntryType iEventLogEntryType, string sMessage)
        {
            string sLogName;
            switch (iSource)
            {
                case AlbezoEventSource.Albezo:
                    sLogName = "Albezo";
                    break;
                case AlbezoEventSource.ReportDesigner:
                    sLogName = "Report Designer";
                    break;
                case AlbezoEventSource.SystemManager:
                    sLogName = "System Manager";
                    break;
                case AlbezoEventSource.LegacyInterface:
                    sLogName = "Legacy Interface";
                    break;
                case AlbezoEventSource.CPSQLDependency:
                    sLogName = "CPSQLDepenency";
                    break;
                case AlbezoEventSource.AlbezoMail:
                    sLogName = "CP Mail";
                    break;
                case AlbezoEventSource.CPGuestLicenses:
                    sLogName = "CPGuestLicenses";
                    break;
                case AlbezoEventSource.AldaNo:
                    sLogName = "AldaNo";
                    break;
                case AlbezoEventSource.CPExportPublishing:
                    sLogName = "CPExportPublishing";
                    break;
                case AlbezoEventSource.CPControls:
                    sLogName = "CPControls";
                    break;
                default:
                    sLogName = "Albezo";
                    break;
            }

            try
            {
                if (!EventLog.SourceExists(sLogName))
                {
                    EventLog.CreateEventSource(sLogName, "Albezo");
                }
                EventLog.WriteEntry(sLogName, sMessage, iEventLogEntryType);
            }
            catch (Exception)
            {
                // shouldn't happen
            }
        }

        /// <summary>
        /// With publish true, removes the key for in-process regions locally and announces it, then
        /// deletes the Redis field and returns whether it existed. With publish false in an
        /// in-process region, only the local copy is dropped and the result says whether it was
        /// there.
        /// </summary>
        internal static bool RemoveCacheItem(string key, string region, bool publish)
        {
            if (string.IsNullOrEmpty(key))
            {
                // These throw before the try, so they reach the caller rather than the event log.
                throw new ArgumentNullException();
            }

            if (string.IsNullOrEmpty(region))
            {
                throw new ArgumentNullException();
            }

            try
            {
                bool isInprocessCacheRegion = LocalCacheRegions.Contains(region);
                if (publish && isInprocessCacheRegion)
                {
                    PublishRemoveCacheItem(key, region);
                }

                if (isInprocessCacheRegion && InprocessCache.TryGetValue(region, out ConcurrentDictionary<string, object> inprocessRegion))
                {
                    bool retVal = inprocessRegion.TryRemove(key, out _);
                    // Returning here keeps a pub/sub-triggered removal from deleting the shared
                    // Redis field that the sending process has just written through Put.
                    if (!publish)
                    {
                        return retVal;
                    }
                }

                IDatabase cacheDatabase = GetDatabase();
                // HashDelete is synchronous and returns false when the field was absent; no
                // database also gives false.
                return cacheDatabase != null && cacheDatabase.HashDelete(region, key);
            }
            catch (Exception ex)
            {
                RaiseErrorToEventLog(AlbezoEventSource.Albezo, EventLogEntryType.Error, ex);
                return false;
            }
        }

        private static void AddUpdateInprocessCachedItem<T>(string region, string key, T value)
        {
            // Regions without a dictionary are ignored, so only regions registered in
            // InitializeCacheClient get local copies.
            if (InprocessCache.TryGetValue(region, out ConcurrentDictionary<string, object> inprocessregion))
            {
                inprocessregion[key] = value;
            }
        }

        /// <summary>
        /// Handles "region|processId" messages from PublishClearRegion; malformed messages and
        /// those this process sent are ignored, and the clear runs with publish false so it is not
        /// broadcast again.
        /// </summary>
        private static void ClearRegionSubscriptionHandler(RedisChannel channel, RedisValue item)
        {
            if (string.IsNullOrEmpty(item))
            {
                return;
            }
            string[] values = item.ToString().Split('|');
            if (values.Length != 2)
            {
                return;
            }
            if (string.IsNullOrEmpty(values[0]) || string.IsNullOrEmpty(values[1]))
            {
                return;
            }
            // An unparsable id is treated as coming from another process.
            if (Guid.TryParse(values[1], out Guid processId) && ProcessId == processId)
            {
                return;
            }
            CacheClearRegion(values[0], false);
        }

        internal static Tuple<T, long> GetCacheItem<T>(T value, TimeSpan? timeout)
        {
            // Expiry is absolute whole seconds since DateTime.MinValue in UTC, with both parts
            // truncated: a 90.9 second timeout adds 90. A zero or sub-second timeout stores the
            // current second, which IsExpired already treats as expired.
            long expirationTime = timeout.HasValue ? DateTime.UtcNow.Ticks / TimeSpan.TicksPerSecond + timeout.Value.Ticks / TimeSpan.TicksPerSecond : 0L;
            return new Tuple<T, long>(value, expirationTime);
        }

        internal static ConnectionMultiplexer GetConnectionMultiplexer()
        {
            //return null if cache is disabled; _configurationOptions.Index is index of Redis database in which cached items are stored
            if (!CacheEnabled)
            {
                return null;
            }

            // When cache.AbortOnConnectFail is false, Connect can return a multiplexer that is not
            // yet connected and keeps retrying, which the IsConnected check below handles.
            ConnectionMultiplexer retVal = LazyConnectionMutiplexer.Value;
            // Lazy Subscription Handler instantation.
            if (retVal.IsConnected)
            {
                // Subscriptions are registered only once a connection exists; the value is read
                // purely for that side effect.
                if (!LazySubscriptionHandlers.IsValueCreated)
                {
                    object obj = LazySubscriptionHandlers.Value;
                }
                return retVal;
            }
            // Logged on every call made while disconnected, after which the caller treats the
            // cache as unavailable.
            RaiseMessageToEventLog(AlbezoEventSource.Albezo, EventLogEntryType.Warning, "Unable to connect to configured cache server(s): " +
                ConfigurationManager.AppSettings["cache.Servers"]);
            return null;
        }

        internal static IDatabase GetDatabase()
        {
            ConnectionMultiplexer connectionMultiplexer = GetConnectionMultiplexer();
            // _configurationOptions is assigned inside InitializeCacheClient, which has already
            // run whenever a non-null multiplexer comes back.
            return connectionMultiplexer?.GetDatabase(_configurationOptions.CacheIndex);
        }

        internal static Func<string, bool, Tuple<T, long>> GetDeserializer<T>(CacheSerializer serializer)
        {
            // Unlisted enum values fall back to NetDataContractSerializer, as in GetSerializer, so
            // reading and writing with the same setting stay consistent.
            switch (serializer)
            {
                case CacheSerializer.NetDataContractSerializer:
                    return NetDataContractDeserializer<Tuple<T, long>>;

                case CacheSerializer.NewtonSoft:
                    return JsonDeserializer<Tuple<T, long>>;

                default:
                    return NetDataContractDeserializer<Tuple<T, long>>;
            }
        }

        internal static Func<Tuple<T, long>, bool, string> GetSerializer<T>(CacheSerializer serializer)
        {
            switch (serializer)
            {
                case CacheSerializer.NetDataContractSerializer:
                    return NetDataContractSerializer;

                case CacheSerializer.NewtonSoft:
                    return JsonSerializer;

                default:
                    return NetDataContractSerializer;
            }
        }

        /// <summary>
        /// Runs once through the Lazy: it loads configuration, registers each CacheRegion member
        /// whose CacheRegionInfoAttribute has InProcess set and whose name is not disabled, gives
        /// each an empty dictionary, and only then connects.
        /// </summary>
        private static ConnectionMultiplexer InitializeCacheClient()
        {
            if (!CacheEnabled)
            {
                return null;
            }

            _configurationOptions = GetConfiguration();

            foreach (string region in Enum.GetNames(typeof(CacheRegion)).Where(x =>
            {
                // SingleOrDefault throws if a member has the attribute twice; members without it
                // stay out-of-process.
                var attrib = typeof(CacheRegion).GetField(x).GetCustomAttributes(false).OfType<CacheRegionInfoAttribute>().SingleOrDefault();
                return attrib != null && attrib.InProcess && !_configurationOptions.DisabledRegions.Contains(x);
            }))
            {
                LocalCacheRegions.Add(region);
                InprocessCache[region] = new ConcurrentDictionary<string, object>();
            }
            return ConnectionMultiplexer.Connect(_configurationOptions.RedisConfigurationOptions);
        }

        private static object InitializeSubscriptionHandlers()
        {
            // Returns the existing connection, since GetConnectionMultiplexer reaches this only
            // after that value has been created.
            ISubscriber subscriber = LazyConnectionMutiplexer.Value.GetSubscriber();
            subscriber.Subscribe(ClearRegionChannel, ClearRegionSubscriptionHandler);
            subscriber.Subscribe(RemoveCacheItemChannel, RemoveCacheItemSubscriptionHandler);
            return null;
        }

        internal static bool IsExpired<T>(Tuple<T, long> item)
        {
            // Zero means never expires, and a null tuple counts as not expired; otherwise an item
            // expires in the second equal to its stored value, e.g. stored 1000 is expired when
            // the current second is 1000.
            return item != null && item.Item2 != 0 && DateTime.UtcNow.Ticks / TimeSpan.TicksPerSecond >= item.Item2;
        }

        /// <summary>
        /// Reverses JsonSerializer: compressed values are Base64-decoded and gunzipped, and plain
        /// values are read as UTF-8 JSON.
        /// </summary>
        private static T JsonDeserializer<T>(string value, bool decompress = false)
        {
            using var stream = new MemoryStream((decompress ? (Func<string, byte[]>)Convert.FromBase64String : Encoding.UTF8.GetBytes)(value));
            var serializer = Newtonsoft.Json.JsonSerializer.Create(SerializerSettingsJson);
            if (decompress)
            {
                using var gzipStream = new GZipStream(stream, CompressionMode.Decompress);
                using var streamReader = new StreamReader(gzipStream);
                using var jsonReader = new JsonTextReader(streamReader);
                return serializer.Deserialize<T>(jsonReader);
            }
            using var streamReader2 = new StreamReader(stream);
            using var jsonReader2 = new JsonTextReader(streamReader2);
            return serializer.Deserialize<T>(jsonReader2);
        }

        /// <summary>
        /// Produces UTF-8 JSON text, or when compress is true, gzipped JSON encoded as Base64 so
        /// the binary result can be stored as a string.
        /// </summary>
        private static string JsonSerializer<T>(T value, bool compress = false)
        {
            Func<byte[], string> serialize = compress ? (Func<byte[], string>)Convert.ToBase64String : Encoding.UTF8.GetString;
            using var stream = new MemoryStream();
            var serializer = Newtonsoft.Json.JsonSerializer.Create(SerializerSettingsJson);
            if (compress)
            {
                // These using declarations end with this block, so the writers and gzip stream are
                // flushed and closed before ToArray reads the buffer; MemoryStream.ToArray still
                // works after the stream is closed.
                using var gzipStream = new GZipStream(stream, CompressionMode.Compress);
                using var streamWriter = new StreamWriter(gzipStream);
                using var jsonWriter = new JsonTextWriter(streamWriter);
                serializer.Serialize(jsonWriter, value);
            }
            else
            {
                using var streamWriter2 = new StreamWriter(stream);
                using var jsonWriter2 = new JsonTextWriter(streamWriter2);
                serializer.Serialize(jsonWriter2, value);
            }

            return serialize(stream.ToArray());
        }

        private static T NetDataContractDeserializer<T>(string value, bool decompress = false)
        {
            // Mirrors NetDataContractSerializer: the flag chooses between Base64 plus gunzip and
            // plain UTF-8 bytes.
            using var stream = new MemoryStream((decompress ? (Func<string, byte[]>)Convert.FromBase64String : Encoding.UTF8.GetBytes)(value));
            var serializer = new NetDataContractSerializer();
            if (!decompress)
            {
                return (T)serializer.Deserialize(stream);
            }
            using var gzipStream = new GZipStream(stream, CompressionMode.Decompress);
            return (T)serializer.Deserialize(gzipStream);
        }

        /// <summary>
        /// Embeds type information in the XML, so the reader needs the same types loaded; plain
        /// output is the UTF-8 text of the XML, and compressed output is Base64 of the gzipped XML.
        /// </summary>
        private static string NetDataContractSerializer<T>(T value, bool compress = false)
        {
            Func<byte[], string> serialize = compress ? (Func<byte[], string>)Convert.ToBase64String : Encoding.UTF8.GetString;
            using var stream = new MemoryStream();
            var serializer = new NetDataContractSerializer();
            if (compress)
            {
                // Disposing this at the end of the block writes the gzip trailer before the buffer
                // is copied.
                using var gzipStream = new GZipStream(stream, CompressionMode.Compress, false);
                serializer.Serialize(gzipStream, value);
            }
            else
            {
                serializer.Serialize(stream, value);
            }

            return serialize(stream.ToArray());
        }

        private static void PublishClearRegion(string region)
        {
            ISubscriber subscriber = GetSubscriber();
            // Not awaited, and a no-op when there is no subscriber; receivers skip the message
            // when the process id is their own.
            subscriber?.PublishAsync(ClearRegionChannel, string.Format("{0}|{1}", region, ProcessId));
        }

        /// <summary>
        /// Formats source, message, stack trace and any inner exception into one event log entry
        /// under the mapped source; failures while logging are swallowed so reporting an error does
        /// not throw into the caller's catch block.
        /// </summary>
        internal static void RaiseErrorToEventLog(AlbezoEventSource source, EventLogEntryType eventLogEntryType, Exception exception)
        {
            string sLogName;
            var builder = new StringBuilder(4000);
            switch (source)
            {
                case AlbezoEventSource.Albezo:
                    sLogName = "Albezo";
                    break;
                case AlbezoEventSource.ReportDesigner:
                    sLogName = "Report Designer";
                    break;
                case AlbezoEventSource.SystemManager:
                    sLogName = "System Manager";
                    break;
                case AlbezoEventSource.LegacyInterface:
                    sLogName = "Legacy Interface";
                    break;
                case AlbezoEventSource.CPSQLDependency:
                    sLogName = "CPSQLDepenency";
                    break;
                case AlbezoEventSource.AlbezoMail:
                    sLogName = "CP Mail";
                    break;
                case AlbezoEventSource.CPGuestLicenses:
                    sLogName = "CPGuestLicenses";
                    break;
                case AlbezoEventSource.AldaNo:
                    sLogName = "AldaNo";
                    break;
                case AlbezoEventSource.CPExportPublishing:
                    sLogName = "CPExportPublishing";
                    break;
                case AlbezoEventSource.CPControls:
                    sLogName = "CPControls";
                    break;
                default:
                    sLogName = "Albezo";
                    break;
            }

            try
            {
                builder.AppendLine(string.Concat("Source: ", exception.Source));
                builder.AppendLine(string.Concat("Description: ", exception.Message));
                builder.AppendLine(string.Concat("StackTrace: ", exception.StackTrace));
                if (exception.InnerException != null)
                {
                    // Uses the inner exception's full ToString, which includes its own stack
                    // trace.
                    builder.AppendLine(string.Format("Inner Exception: {0}", exception.InnerException));
                }

                if (!EventLog.SourceExists(sLogName))
                {
                    EventLog.CreateEventSource(sLogName, "Albezo");
                }

                EventLog.WriteEntry(sLogName, builder.ToString(), eventLogEntryType);
            }
            catch (Exception)
            {
                // shouldn't happen
            }
        }

        /// <summary>
        /// Handles "key|region|processId" messages from PublishRemoveCacheItem, ignoring malformed
        /// ones, regions that are not in-process here, and messages this process sent; it removes
        /// with publish false so only the local copy is dropped.
        /// </summary>
        private static void RemoveCacheItemSubscriptionHandler(RedisChannel channel, RedisValue item)
        {
            if (string.IsNullOrEmpty(item))
            {
                return;
            }
            string[] values = item.ToString().Split('|');
            if (values.Length != 3)
            {
                return;
            }
            if (string.IsNullOrEmpty(values[0]) || string.IsNullOrEmpty(values[1]) || string.IsNullOrEmpty(values[2]) || !LocalCacheRegions.Contains(values[1]))
            {
                return;
            }
            if (Guid.TryParse(values[2], out Guid processId) && ProcessId == processId)
            {
                return;
            }
            RemoveCacheItem(values[0], values[1], false);
        }

        private static bool TryGetInprocessCachedItem(string region, string key, out object value)
        {
            // Returns false with a null value when the region is not in-process or the key is
            // absent.
            value = null;
            if (!LocalCacheRegions.Contains(region))
            {
                return false;
            }

            return InprocessCache.TryGetValue(region, out ConcurrentDictionary<string, object> cachedItem) && cachedItem.TryGetValue(key, out value);
        }
    }
}
