/*
 * Supplies payment terms as Guid code to description pairs, loaded from the PaymentTerms table
 * into a shared in-memory cache and reused after that. GetList passes the cached full list through
 * Filter with the caller's pattern and count, and runs DataPortal_Fetch only when the cache has no
 * entry.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Text;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.CPCache;

namespace Albezo.CommonServices.Shared.NameValueLists
{
	/// <summary>Provides users with the currently defined list of project payment terms in the system.</summary>
	[Serializable()]
	public class PaymentTermNameValueList : CPNameValueListBase<Guid, string>
	{
        /// <summary>Constructor</summary>
        public PaymentTermNameValueList() { }

		/// <summary>Fetches an instance of this object from the database.</summary>
		public static PaymentTermNameValueList GetList(string pattern = null, int count = 0)	
        {
            // The full unfiltered list sits under one key in the shared region, so every caller
            // works from the same fetched rows.
            var list = MemCache<PaymentTermNameValueList>.CacheGet(CacheKeys.PaymentTermNameValueList, CacheRegion.Shared);
            
            if(list == null)
            {
                list = DataPortal.Fetch<PaymentTermNameValueList>();
                // Stored before filtering, so later calls with other patterns still start from
                // every term.
                list.CachePut(CacheKeys.PaymentTermNameValueList, CacheRegion.Shared);    //Shared
            }
            
            // With the defaults, a null pattern and a count of 0 go to Filter as given.
            return Filter<PaymentTermNameValueList>(list, pattern, count);
		}
        
        /// <summary>Called by the server-side DataPortal to retrieve a list of rows from the database.</summary>
        protected void DataPortal_Fetch()
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            // Only non-deleted terms are read, in description order, which is the order they are
            // added.
            const string cmdText = "SELECT Code, Description FROM PaymentTerms "
                                 + " WITH (NOLOCK) WHERE Deleted = 0 ORDER BY Description";
            
            SqlDatabase database = CPUtilities.CreateDatabase();
            
            using (DbCommand sqlCommand = CPUtilities.GetSqlStringCommand(database, cmdText))
            {
                using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(sqlCommand)))
                {
                    while (dr.Read())
                    {
                        this.Add( new NameValuePair(dr.GetGuid("Code"), dr.GetString("Description")) );
                    }
                }
            }

            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

	}
}
