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
	/// <summary>Provides users with the currently defined list of administration payroll cycles in the system.</summary>
	[Serializable()]
	public class PayrollCycleNameValueList : CPNameValueListBase<string, string>
	{
		/// <summary>Fetches an instance of this object from the database.</summary>
		/// <returns>A read-only object of this type.</returns>
		public static PayrollCycleNameValueList GetList()	
        {
            // The list is loaded once and then served from the shared cache until it expires, so
            // database changes appear only after that.
            var list = MemCache<PayrollCycleNameValueList>.CacheGet(CacheKeys.PayrollCycleNameValueList, CacheRegion.Shared);

		    if(list == null)
		    {
		        list = DataPortal.Fetch<PayrollCycleNameValueList>();
		        list.CachePut(CacheKeys.PayrollCycleNameValueList, CacheRegion.Shared);
            }
		    
            // The cached instance itself is returned, so every caller shares one object. Because
            // the fetch leaves it read-only, no caller can add to it.
            return list;
		}
        
        /// <summary>Called by the server-side DataPortal to retrieve a list of rows from the database.</summary>
        protected void DataPortal_Fetch()
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            const string cmdText = "Select Code, Description From PayrollCycle with(nolock) Where Deleted = 0x0 Order By Description";
           
            SqlDatabase database = CPUtilities.CreateDatabase();

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(database, cmdText))
            {
                using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(dbCommand)))
                {
                    while (dr.Read())
                    {
                        // Codes are strings here, unlike the Guid codes of payment terms, so the
                        // list uses string keys.
                        this.Add(new NameValuePair(dr.GetString("Code"), dr.GetString("Description")));
                    }
                }
            }

            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

	}
}
