/*
 * Stores WIF session tokens in the shared MemCache under the SingleSignOn region, keyed by the
 * string form of the key's ContextId. Add, get and remove take a per-instance lock around the
 * cache call. The bulk lookup and bulk removal overloads throw NotSupportedException.
 */
using System;
using System.Collections.Generic;

using System.IdentityModel.Tokens;
using System.Xml;

using Albezo.CommonServices.CPCache;


namespace Albezo.CommonServices.SSO
{
	// The keys are tested with "is null": Mono's SessionSecurityTokenCacheKey has no == / != (they throw).
	public class CPSessionSecurityTokenCache : SessionSecurityTokenCache
	{
		private TimeSpan? timeOut;
		/// <summary>
		/// The lock belongs to this instance, so two instances of this cache do not serialize
		/// against each other.
		/// </summary>
		private object syncRoot = new object();

		public CPSessionSecurityTokenCache()
		{
			timeOut = TimeSpan.FromHours(4);
		}

		public override void AddOrUpdate(SessionSecurityTokenCacheKey key, SessionSecurityToken value, DateTime expiryTime)
		{
			if (!(key is null))
			{
				lock (this.syncRoot)
				{
					// Only ContextId forms the key, so two keys with the same context id share one
					// entry and the later write replaces the earlier. expiryTime is not passed to
					// CachePut.
					MemCache<SessionSecurityToken>.CachePut(key.ContextId.ToString(), value, CacheRegion.SingleSignOn);
				}
			}
			else
			{
				throw new ArgumentNullException("key");
			}
		}

		public override SessionSecurityToken Get(SessionSecurityTokenCacheKey key)
		{
			object obj;

			if (!(key is null))
			{
				lock (this.syncRoot)
				{
					obj = MemCache<SessionSecurityToken>.CacheGet(key.ContextId.ToString(), CacheRegion.SingleSignOn);
				}
			}
			else
			{
				// A null key counts as a cache miss here, whereas AddOrUpdate throws for it and
				// Remove ignores it.
				return null;
			}

			return (SessionSecurityToken)obj;
		}

		public override void Remove(SessionSecurityTokenCacheKey key)
		{
			if (!(key is null))
			{
				lock (this.syncRoot)
				{
					MemCache.CacheRemove(key.ContextId.ToString(), CacheRegion.SingleSignOn, true);
				}
			}
		}

		public override IEnumerable<SessionSecurityToken> GetAll(string endpointId, UniqueId contextId)
		{

			// Any caller that needs these overloads gets a NotSupportedException.
			throw new NotSupportedException();
		}

		public override void RemoveAll(string endpointId)
		{
			throw new NotSupportedException();
		}

		public override void RemoveAll(string endpointId, UniqueId contextId)
		{
			throw new NotSupportedException();
		}
	}

}
