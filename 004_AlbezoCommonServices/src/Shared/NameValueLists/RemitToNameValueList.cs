/*
 * Provides the non-deleted RemitTo names, keyed by Id and ordered by name, and keeps them in the
 * SysData cache region. GetList checks the cache first and fetches through the DataPortal only on
 * a miss.
 */
using System;
using System.Data.Common;
using System.Text;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.CPCache;
namespace Albezo.CommonServices.Shared.NameValueLists
{
	[Serializable]
	public class RemitToNameValueList : CPNameValueListBase<System.Guid, string>
	{
		/// <summary>
		/// Populate List will the po RemitTo List.

		/// </summary>
		public static RemitToNameValueList GetList()
		{
			// The cached object is the list itself, so callers share one instance until the cache
			// entry is gone.
			RemitToNameValueList list = CPCache.MemCache<RemitToNameValueList>.CacheGet(CacheKeys.RemitToNameValueList, CacheRegion.SysData, false, CacheSerializer.Default);

			if (list == null)
			{
				// On a miss the fetched list is cached under a fixed key, so later calls skip the
				// database.
				list = DataPortal.Fetch<RemitToNameValueList>();
				list.CachePut(CacheKeys.RemitToNameValueList, CacheRegion.SysData);
			}

			return list;
		}

		protected void DataPortal_Fetch()
		{
			// Events are off and the list is unlocked during loading, because Add is rejected
			// while the list is read-only.
			this.RaiseListChangedEvents = false;
			this.IsReadOnly = false;

			SqlDatabase db = CPUtilities.CreateDatabase();
			StringBuilder sqlStatement = new StringBuilder();

			sqlStatement.Append("Select Id, Name From RemitTo  WITH (NOLOCK) Where Deleted = 0 ORDER BY Name");

			using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, sqlStatement.ToString()))
			{
				using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
				{
					while (dr.Read())
					{
						this.Add(new NameValuePair(dr.GetGuid("Id"), dr.GetString("Name")));
					}
				}
			}

			this.IsReadOnly = true;
			this.RaiseListChangedEvents = true;
		}
	}
}
