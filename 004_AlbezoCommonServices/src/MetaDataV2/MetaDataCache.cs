/*
 * Keeps one in-process cache of metadata entity lists, keyed by the caller's language, company
 * profile and application type plus the entity name, and loads a list through
 * MetaDataEntityList.GetMetaDataByEntity on a miss. The dictionary is created on first use, and
 * that first use also subscribes to a Redis pub/sub channel. A message of the form "Metadata|x" on
 * that channel empties the whole dictionary.
 */
namespace Albezo.CommonServices.MetaDataV2 {
    using System;
    using System.Collections.Concurrent;
    using CPCache;
    using Csla;

    using StackExchange.Redis;

    public class MetadataCache {
        private const string ClearRegionChannel = "CacheClearRegion";
        public MetaDataEntityList Get(string entity) {
            if (string.IsNullOrEmpty(entity)) {
                throw new ArgumentException(@"Value cannot be null or empty.", nameof(entity));
            }
            // Each context value falls back to a default when absent, so an empty context reads as
            // language "E", profile "PSO" and type "W".
            var language = (string)ApplicationContext.GlobalContext["Language"] ??"E";
            var applicationType = (string)ApplicationContext.GlobalContext["ApplicationType"] ?? "W";
            var companProfile = (string)ApplicationContext.GlobalContext["CompanyProfile"] ?? "PSO";
            

            // The key for entity "Task" with the defaults is "EPSOW~Task~".
            // ConcurrentDictionary.GetOrAdd may run the factory more than once under contention,
            // but only one result is stored.
            return Cache.Value.GetOrAdd(
                $@"{language}{companProfile}{applicationType}~{entity}~",
                x => MetaDataEntityList.GetMetaDataByEntity(entity, language, applicationType, null));
        }

        private static void ClearRegionSubscriptionHandler(RedisChannel channel, RedisValue item) {
            if (String.IsNullOrEmpty(item)) {
                return;
            }
            var channelInfo = item.ToString().Split('|');
            // Only a message with exactly two non-empty parts whose first part is "Metadata" (any
            // case) gets through. For example, "Metadata|x" passes while "Other|x" or "Metadata|"
            // is ignored.
            if (channelInfo.Length != 2
                || String.IsNullOrEmpty(channelInfo[0])
                || String.IsNullOrEmpty(channelInfo[1])
                || !channelInfo[0].Equals("Metadata", StringComparison.OrdinalIgnoreCase)) {
                return;
            }

            // The whole cache is dropped, whatever the second part names.
            Cache.Value.Clear();
        }
        
        private static readonly Lazy<ConcurrentDictionary<string, MetaDataEntityList>> Cache =
            new Lazy<ConcurrentDictionary<string, MetaDataEntityList>>(Initialize);

        /// <summary>
        /// Lazy runs this once, so the subscription is made once per process. If GetSubscriber
        /// yields null, the cache works without remote clearing.
        /// </summary>
        private static ConcurrentDictionary<string, MetaDataEntityList> Initialize()
        {
            MemCache.GetSubscriber()
                ?.Subscribe(ClearRegionChannel, ClearRegionSubscriptionHandler);
            return new ConcurrentDictionary<string, MetaDataEntityList>();
        }
    }
}
