using System;
using System.Text;
using Csla.Data;
using Csla;
using System.Data.SqlClient;
using System.Data;
using System.Web;
using Microsoft.Practices.EnterpriseLibrary.Common.Configuration;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.CPCache;

namespace Albezo.CommonServices.Shared.NameValueLists
{
	#region EmployeeTypeNameValueList - Business Object Layer

	/// <summary>
	/// A name/value list of all Employee Types that are not deleted
	/// </summary>
	[Serializable()]
	public class EmployeeTypeNameValueList : CPNameValueListBase<string, string>
	{
		/// <summary>
		/// Returns a list of EmployeeTypeNameValuePairs (restricted to only non-deleted records)
		/// </summary>
		public static EmployeeTypeNameValueList GetList()
		{
		    var cachedResult = Albezo.CommonServices.CPCache.MemCache<EmployeeTypeNameValueList>.CacheGet(CPCache.CacheKeys.EmployeeTypeNameValueList);
            
            if (cachedResult == null)
		    {
		        cachedResult = Csla.DataPortal.Fetch<EmployeeTypeNameValueList>();
                // Store the result in the cache
		        cachedResult.CachePut(CPCache.CacheKeys.EmployeeTypeNameValueList);

		    }

            return cachedResult;
		}

		#region Data Access

		/// <summary>
		/// Fill name-value pairs from data source.
		/// </summary>
        protected void DataPortal_Fetch()
		{
			RaiseListChangedEvents = false;
			IsReadOnly = false;

			var db = CPUtilities.CreateDatabase();

			var cmdText = new StringBuilder();
			cmdText.Append("SELECT Code, Description FROM EmployeeType  WITH (NOLOCK) WHERE Deleted = 0");

			using (var cmd = CPUtilities.GetSqlStringCommand(db, cmdText.ToString()))
			{
			    using (var dataReader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dataReader.Read())
                    {
                        Add(new NameValuePair(dataReader.GetString("Code"), dataReader.GetString("Description")));
                    }
                }
			}

			IsReadOnly = true;
			RaiseListChangedEvents = true;
		}
		
		#endregion
	}
	#endregion 	// EmployeeTypeNameValueList - Business Object Layer
}
