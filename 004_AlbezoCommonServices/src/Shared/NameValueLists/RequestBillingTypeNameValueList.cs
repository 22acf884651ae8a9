/*
 * Provides RequestBillingType codes and their descriptions as a read-only list keyed by code,
 * either for one code or for the whole table. Each factory first looks in the global MemCache
 * region and calls the data portal only on a miss, then stores the fetched list under the same key
 * so that later calls reuse it. The two DataPortal_Fetch overloads differ only by a WHERE filter
 * versus an ORDER BY, and the data portal picks the one whose criteria matches the Fetch call.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Text;
using Csla;
using Albezo.CommonServices.CPCache;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.CommonServices.Shared.NameValueLists
{
	/// <summary>
	/// Read-Only list of RequestBillingType objects.
	/// </summary>
	[Serializable()]
	public class RequestBillingTypeNameValueList : CPNameValueListBase<Int32, String>
	{
		#region Factory Methods

		#region GetRequestBillingType

		public static RequestBillingTypeNameValueList GetRequestBillingType(Byte billingType)
		{
			RequestBillingTypeNameValueList retValue;

			// The cache key is the shared base key plus the code as text, e.g. billingType 3 gives
			// the base key followed by "3", so each code has its own cache entry.
			retValue = MemCache<RequestBillingTypeNameValueList>.CacheGet(CacheKeys.RequestBillingTypeNameValueList + billingType.ToString(), CacheRegion.Global,
																		  false, CacheSerializer.ADFBinary);
			// A null from the cache means a miss. The fetched list is cached even when it is
			// empty, so a code with no row is not queried again while that entry lasts.
			if (retValue == null)
			{
				retValue =
					DataPortal.Fetch<RequestBillingTypeNameValueList>(
						new SingleCriteria<RequestBillingTypeNameValueList, byte>(billingType));
				retValue.CachePut(CacheKeys.RequestBillingTypeNameValueList + billingType.ToString(), CacheRegion.Global,
								  default(TimeSpan?), false, false, CacheSerializer.ADFBinary);
			}

			return retValue;
		}

		/// <summary>
		/// Returns a RequestBillingTypeNameValueList of all RequestBillingType values.
		/// </summary>
		public static RequestBillingTypeNameValueList GetRequestBillingTypes()
		{
			RequestBillingTypeNameValueList retValue;

			// The full list uses the base key with no code appended, so it is stored apart from
			// the per-code entries.
			retValue = MemCache<RequestBillingTypeNameValueList>.CacheGet(CacheKeys.RequestBillingTypeNameValueList + string.Empty,
				CacheRegion.Global, false, CacheSerializer.ADFBinary);
			if (retValue == null)
			{
				// Fetch with no criteria routes to the parameterless DataPortal_Fetch.
				retValue = DataPortal.Fetch<RequestBillingTypeNameValueList>();
				retValue.CachePut(CacheKeys.RequestBillingTypeNameValueList + string.Empty, CacheRegion.Global,
								  default(TimeSpan?), false, false, CacheSerializer.ADFBinary);
			}

			return retValue;
		}

		#endregion

		#endregion

		#region Constructor

		public RequestBillingTypeNameValueList()
		{
		}

		#endregion

		#region DataAccess

		/// <summary>
		/// The code is passed as a parameter, not joined into the SQL text. The result holds only
		/// rows matching that code, with no ORDER BY.
		/// </summary>
		protected void DataPortal_Fetch(SingleCriteria<RequestBillingTypeNameValueList, byte> criteria)
		{
			this.RaiseListChangedEvents = false;
			this.IsReadOnly = false;

			var db = CPUtilities.CreateDatabase();
			var cmdText = new StringBuilder();
			cmdText.Append("SELECT   RequestBillingType, ");
			cmdText.Append("         [Description] ");
			cmdText.Append("FROM     RequestBillingType WITH (NOLOCK) ");
			cmdText.Append("WHERE    RequestBillingType = @RequestBillingType");
			using (var cmd = CPUtilities.GetSqlStringCommand(db, cmdText.ToString()))
			{
				db.AddInParameter(cmd, "@RequestBillingType", DbType.Byte, criteria.Value);
				using (var dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
				{
					while (dr.Read())
					{
						// The byte code widens to the Int32 key type, e.g. a code of 2 becomes key
						// 2 with its Description as the value.
						this.Add(new NameValuePair(dr.GetByte("RequestBillingType"), dr.GetString("Description")));
					}
				}
			}

			this.IsReadOnly = true;
			this.RaiseListChangedEvents = true;
		}

		protected void DataPortal_Fetch()
		{
			this.RaiseListChangedEvents = false;
			this.IsReadOnly = false;

			var db = CPUtilities.CreateDatabase();
			var cmdText = new StringBuilder();
			cmdText.Append("SELECT   RequestBillingType, ");
			cmdText.Append("         [Description] ");
			cmdText.Append("FROM     RequestBillingType WITH (NOLOCK) ");
			// ORDER BY keeps the full list sorted by code, and that order holds in the list
			// because rows are added in read order.
			cmdText.Append("ORDER BY RequestBillingType");
			using (var cmd = CPUtilities.GetSqlStringCommand(db, cmdText.ToString()))
			{
				using (var dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
				{
					while (dr.Read())
					{
						this.Add(new NameValuePair(dr.GetByte("RequestBillingType"), dr.GetString("Description")));
					}
				}
			}

			this.IsReadOnly = true;
			this.RaiseListChangedEvents = true;
		}

		#endregion

	}
}
