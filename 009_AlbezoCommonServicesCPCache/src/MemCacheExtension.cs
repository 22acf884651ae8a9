using System;
using System.IO;
using System.Runtime.Serialization.Formatters.Binary;

namespace Albezo.CommonServices.CPCache
{
	/// <summary>A memory cache extension.</summary>
	public static class MemCacheExtension
	{
		#region "Cache Methods with MemCache<T>"

		/// <summary>A T extension method that gets an object to insert into the cache to extract the type.</summary>
		/// <param name="value">The value.</param>
		/// <param name="key">The key.</param>
		/// <param name="region">The region.</param>
		/// <returns>A T.</returns>
		public static T CacheGet<T>(this T value, string key, CacheRegion region, bool decompress = false, CacheSerializer cacheSerializer = CacheSerializer.NetDataContractSerializer)
		{
			// The value is only used to infer T. Its contents are ignored.
			return MemCache<T>.CacheGet(key, region, decompress, cacheSerializer);
		}

		/// <summary>Cache get.</summary>
		/// <typeparam name="T">Generic type parameter.</typeparam>
		/// <param name="value">	The value.</param>
		/// <param name="key">   	The key.</param>
		/// <param name="region">	The region.</param>
		/// <param name="decompress">	(Optional) true to decompress.</param>
		/// <returns>A T</returns>
		public static T CacheGet<T>(this T value, string key, string region, bool decompress = false, CacheSerializer cacheSerializer = CacheSerializer.NetDataContractSerializer)
		{
			return MemCache<T>.CacheGet(key, region, decompress, cacheSerializer);
		}

		/// <summary>A T extension method that executes the 'cache put' action.</summary>
		/// <param name="value">   The value.</param>
		/// <param name="key">     The key.</param>
		/// <param name="region">  The region.</param>
		/// <param name="timeout"> (Optional) The timeout.</param>
		/// <param name="compress">(Optional) true to compress.</param>
		public static void CachePut<T>(this T value, string key, CacheRegion region = CacheRegion.Default, TimeSpan? timeout = null, bool compress = false, bool synchronous = false, CacheSerializer cacheSerializer = CacheSerializer.NetDataContractSerializer)
		{
			MemCache<T>.CachePut(key, value, region, timeout, compress, synchronous, cacheSerializer);
		}

		/// <summary>Cache put.</summary>
		/// <typeparam name="T">Generic type parameter.</typeparam>
		/// <param name="value">	The value.</param>
		/// <param name="key">   	The key.</param>
		/// <param name="region">	The region.</param>
		/// <param name="timeout">	(Optional) the timeout.</param>
		/// <param name="compress">	(Optional) true to compress.</param>
		public static void CachePut<T>(this T value, string key, string region, TimeSpan? timeout = null, bool compress = false, bool synchronous = false, CacheSerializer cacheSerializer = CacheSerializer.NetDataContractSerializer)
		{
			MemCache<T>.CachePut(key, value, region, timeout, compress, synchronous, cacheSerializer);
		}

		/// <summary>Clean extension method that Clear Region to extract the type.</summary>
		/// <param name="value"> The value.</param>
		/// <param name="region">The region.</param>
		public static void CacheRemoveRegion<T>(this T value, string region)
		{
			// Publish is always true here.
			MemCache<T>.CacheRemoveRegion(region, true);
		}

		/// <summary>A T extension method that deep copies.</summary>
		/// <param name="value">The value.</param>
		/// <returns>A T.</returns>
		public static T DeepCopy<T>(this T value)
		{
			// Types not marked serializable return the same reference, so the caller shares state
			// with the result.
			if (!typeof(T).IsSerializable)
			{
				return value;
			}

#pragma warning disable BinaryFormatter
			// Don't serialize a null object, simply return the default for that object
			if (value == null)
			{
				// A null value is returned as default without going through the formatter.
				return default(T);
			}

			// The copy is a full serialize and deserialize round trip in memory, so every object
			// in the graph must be serializable.
			var formatter = new BinaryFormatter();
			var stream = new MemoryStream();
			using (stream)
			{
				formatter.Serialize(stream, value);
				// The stream is rewound so that deserialization reads from the first byte written.
				stream.Seek(0, SeekOrigin.Begin);
				return (T)formatter.Deserialize(stream);
			}
#pragma warning restore BinaryFormatter
		}

		#endregion "Cache Methods with MemCache<T>"
	}
}
