using System;
using System.Collections.Generic;

namespace Albezo.CommonServices.CPCache
{
	/// <summary>Interface for memory cache transaction.</summary>
	public interface IMemCacheTransaction
	{
		/// <summary>Creates the transaction.</summary>
		void CreateTransaction();

		#region "Cache Methods"

		/// <summary>Executes this object.</summary>
		void Execute();

		/// <summary>Adds a cache remove region to transaction.</summary>
		/// <param name="region">The region.</param>
		void AddCacheRemoveRegionToTransaction(string region);

		/// <summary>Adds the put to cache transaction.</summary>
		/// <typeparam name="T">Generic type parameter.</typeparam>
		/// <param name="values">The key value pairs.</param>
		/// <param name="region">The region.</param>
		/// <param name="timeout">(Optional) the timeout.</param>
		/// <param name="compress">(Optional) true to compress.</param>
		/// <param name="prefix">(Optional) the prefix.</param>
		/// <param name="cacheSerializer">(Optional) the cache serializer.</param>
		void AddPutToTransaction<T>(IEnumerable<KeyValuePair<string, T>> values, string region, TimeSpan? timeout = null, bool compress = false, string prefix = "", CacheSerializer cacheSerializer = CacheSerializer.NewtonSoft);
		#endregion "Cache Methods"
	}
}
