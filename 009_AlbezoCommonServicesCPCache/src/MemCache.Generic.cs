using System.Collections.Generic;

namespace Albezo.CommonServices.CPCache
{
    /// <summary>A memory cache.</summary>
    /// <typeparam name="T">Generic type parameter.</typeparam>

    public static class MemCache<T>
    {
        /********* HASH GET *********/

        /// <summary>Cache bulk gets in this collection.</summary>
        // I'm leaving these methods here to make it obvious to the developer to try to stay type safe
        /// <typeparam name="T">	Generic type parameter.</typeparam>
        /// <param name="keys">			The keys.</param>
        /// <param name="region">		The region to get the cache key from.</param>
        /// <param name="prefix">		(Optional) the prefix.</param>
        /// <param name="decompress">	(Optional) true to decompress.</param>
        /// <param name="cacheSerializer">(Optional) the cache serializer.</param>
        /// <returns>An IEnumerable&lt;KeyValuePair&lt;string,T&gt;&gt;</returns>
        public static IEnumerable<KeyValuePair<string, T>> CacheBulkGet(IEnumerable<string> keys, CacheRegion region, bool decompress = false, string prefix = "", CacheSerializer cacheSerializer = CacheSerializer.NetDataContractSerializer)
        {
            // The enum overloads pass region.ToString(), so CacheRegion.UDF and the string "UDF"
            // address the same region.
            return MemCache.Get<T>(keys, region.ToString(), decompress, prefix, cacheSerializer);
        }

        /// <summary>Cache bulk gets in this collection.</summary>
        // I'm leaving these methods here to make it obvious to the developer to try to stay type safe
        /// <typeparam name="T">	Generic type parameter.</typeparam>
        /// <param name="keys">			The keys.</param>
        /// <param name="region">		The region to get the cache key from.</param>
        /// <param name="prefix">		(Optional) the prefix.</param>
        /// <param name="decompress">	(Optional) true to decompress.</param>
        /// <param name="cacheSerializer">(Optional) the cache serializer.</param>
        /// <returns>An IEnumerable&lt;KeyValuePair&lt;string,T&gt;&gt;</returns>
        public static IEnumerable<KeyValuePair<string, T>> CacheBulkGet(IEnumerable<string> keys, string region, bool decompress = false, string prefix = "", CacheSerializer cacheSerializer = CacheSerializer.NetDataContractSerializer)
        {
            return MemCache.Get<T>(keys, region, decompress, prefix, cacheSerializer);
        }

        /********* HASH SET *********/

        /// <summary>Cache bulk puts.</summary>
        /// <typeparam name="T">Generic type parameter.</typeparam>
        /// <param name="keyValuePairs">KeyValuePairs to cache.</param>
        /// <param name="region">		The region to store the data in the cache.</param>
        /// <param name="timeout">		(Optional) The timeout.</param>
        /// <param name="compress">		(Optional) true to compress.</param>
        /// <param name="prefix">		(Optional) the prefix.</param>
        /// <param name="cacheSerializer">(Optional) the cache serializer.</param>
        public static void CacheBulkPut(IEnumerable<KeyValuePair<string, T>> keyValuePairs, CacheRegion region, System.TimeSpan? timeout = null, bool compress = false, string prefix = "", CacheSerializer cacheSerializer = CacheSerializer.NetDataContractSerializer)
        {
            // Defaults here use NetDataContractSerializer. Readers must pass the serializer used
            // on write.
            MemCache.Put(keyValuePairs, region.ToString(), timeout, compress, prefix, cacheSerializer);
        }

        /// <summary>Cache bulk puts.</summary>
        /// <typeparam name="T">Generic type parameter.</typeparam>
        /// <param name="keyValuePairs">KeyValuePairs to cache.</param>
        /// <param name="region">		The region to store the data in the cache.</param>
        /// <param name="timeout">		(Optional) The timeout.</param>
        /// <param name="compress">		(Optional) true to compress.</param>
        /// <param name="prefix">		(Optional) the prefix.</param>
        /// <param name="cacheSerializer">(Optional) the cache serializer.</param>
        public static void CacheBulkPut(IEnumerable<KeyValuePair<string, T>> keyValuePairs, string region, System.TimeSpan? timeout = null, bool compress = false, string prefix = "", CacheSerializer cacheSerializer = CacheSerializer.NetDataContractSerializer)
        {
            MemCache.Put(keyValuePairs, region, timeout, compress, prefix, cacheSerializer);
        }

        /********* CACHE GET *********/

        /// <summary>Cache gets.</summary>
        /// <typeparam name="T">Generic type parameter.</typeparam>
        /// <param name="key">   	The key.</param>
        /// <param name="region">	The region to retrieve the cache from.</param>
        /// <param name="decompress">	(Optional) true to decompress.</param>
        /// <param name="cacheSerializer">(Optional) the cache serializer.</param>
        /// <returns>A T.</returns>
        public static T CacheGet(string key, CacheRegion region = CacheRegion.Default, bool decompress = false, CacheSerializer cacheSerializer = CacheSerializer.NetDataContractSerializer)
        {
            // Uses the enum name as the region key, matching the string overload.
            return MemCache.Get<T>(key, region.ToString(), decompress, cacheSerializer);
        }

        /// <summary>Cache gets.</summary>
        /// <typeparam name="T">Generic type parameter.</typeparam>
        /// <param name="key">   	The key.</param>
        /// <param name="region">	The region to retrieve the cache from.</param>
        /// <param name="decompress">	(Optional) true to decompress.</param>
        /// <param name="cacheSerializer">(Optional) the cache serializer.</param>
        /// <returns>A T.</returns>
        public static T CacheGet(string key, string region, bool decompress = false, CacheSerializer cacheSerializer = CacheSerializer.NetDataContractSerializer)
        {
            return MemCache.Get<T>(key, region, decompress, cacheSerializer);
        }

        /// <summary>Returns all data from the cache for the region.</summary>
        /// <typeparam name="T">	Generic type parameter.</typeparam>
        /// <param name="region">	The region to read from.</param>
        /// <param name="decompress">	(Optional) true to decompress.</param>
        /// <param name="cacheSerializer">(Optional) the cache serializer.</param>
        /// <returns>The data in the region.</returns>
        public static IEnumerable<T> CacheGetAll(CacheRegion region, bool decompress = false, CacheSerializer cacheSerializer = CacheSerializer.NetDataContractSerializer)
        {
            // Reads use the enum name, as the writes do.
            return MemCache.GetAll<T>(region.ToString(), decompress, cacheSerializer);
        }

        /// <summary>Returns all data from the cache for the region.</summary>
        /// <typeparam name="T">	Generic type parameter.</typeparam>
        /// <param name="region">	The region to read from.</param>
        /// <param name="decompress">	(Optional) true to decompress.</param>
        /// <param name="cacheSerializer">(Optional) the cache serializer.</param>
        /// <returns>The data in the region.</returns>
        public static IEnumerable<T> CacheGetAll(string region, bool decompress = false, CacheSerializer cacheSerializer = CacheSerializer.NetDataContractSerializer)
        {
            return MemCache.GetAll<T>(region, decompress, cacheSerializer);
        }

        /********* CACHE PUT *********/

        /// <summary>Cache puts.</summary>
        /// <typeparam name="T">Generic type parameter.</typeparam>
        /// <param name="key">   	The key.</param>
        /// <param name="value"> 	The value.</param>
        /// <param name="region">	The region to store the cache in.</param>
        /// <param name="timeout">	(Optional) the timeout.</param>
        /// <param name="compress">	(Optional) true to compress.</param>
        /// <param name="synchronous">	(Optional) true to write synchronously.</param>
        /// <param name="cacheSerializer">(Optional) the cache serializer.</param>
        public static void CachePut(string key, T value, CacheRegion region, System.TimeSpan? timeout = null, bool compress = false, bool synchronous = false, CacheSerializer cacheSerializer = CacheSerializer.NetDataContractSerializer)
        {
            // Synchronous is passed through unchanged to MemCache.Put.
            MemCache.Put(key, value, region.ToString(), timeout, compress, synchronous, cacheSerializer);
        }

        /// <summary>Cache puts.</summary>
        /// <typeparam name="T">Generic type parameter.</typeparam>
        /// <param name="key">   	The key.</param>
        /// <param name="value"> 	The value.</param>
        /// <param name="region">	The region to store the cache in.</param>
        /// <param name="timeout">	(Optional) the timeout.</param>
        /// <param name="compress">	(Optional) true to compress.</param>
        /// <param name="synchronous">	(Optional) true to write synchronously.</param>
        /// <param name="cacheSerializer">(Optional) the cache serializer.</param>
        public static void CachePut(string key, T value, string region, System.TimeSpan? timeout = null, bool compress = false, bool synchronous = false, CacheSerializer cacheSerializer = CacheSerializer.NetDataContractSerializer)
        {
            MemCache.Put(key, value, region, timeout, compress, synchronous, cacheSerializer);
        }

        /// <summary>Cache Removes the region.</summary>
        /// <typeparam name="T">Generic type parameter.</typeparam>
        /// <param name="region">	The region to remove from the cache.</param>
        public static void CacheRemoveRegion(string region, bool publish = true)
        {
            // Publish defaults to true.
            MemCache.CacheClearRegion(region, publish);
        }
    }
}
