using System.Collections.Generic;

namespace Albezo.CommonServices.CPCache
{
	/// <summary>Interface for memory cache batch.</summary>
	public interface IMemCacheBatch
	{
		/// <summary>Creates the batch.</summary>
		void CreateBatch();

		/// <summary>Executes this object.</summary>
		void Execute();

		/// <summary>Executes this object.</summary>
		/// <typeparam name="T">Generic type parameter.</typeparam>
		/// <param name="key">The required reegion to get the value from.</param>
		/// <param name="decompress">(Optional) true to decompress.</param>
		/// <param name="prefix">(Optional) the prefix.</param>
		/// <param name="cacheSerializer">(Optional) the cache serializer.</param>
		/// <returns>The IDictionary.</returns>
		IDictionary<string, T> Execute<T>(string key, bool decompress = false, string prefix = "", CacheSerializer cacheSerializer = CacheSerializer.NewtonSoft);

		/// <summary>Adds a get to the batch.</summary>
		/// <param name="key">The key to get the value for.</param>
		/// <param name="region">The region.</param>
		/// <param name="decompress">(Optional) true to decompress.</param>
		/// <param name="prefix">(Optional) the prefix.</param>
		/// <param name="cacheSerializer">(Optional) the cache serializer.</param>
		void AddGetToBatch(string key, string region, bool decompress = false, string prefix = "", CacheSerializer cacheSerializer = CacheSerializer.NewtonSoft);

		/// <summary>Adds a delete to batch.</summary>
		/// <param name="key">The key to delete.</param>
		/// <param name="region">The region.</param>
		void AddDeleteToBatch(string key, string region, bool decompress = false, string prefix = "", CacheSerializer cacheSerializer = CacheSerializer.NewtonSoft);
	}
}
