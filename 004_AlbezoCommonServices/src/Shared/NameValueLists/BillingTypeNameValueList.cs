/*
 * Serves billing-type code and description pairs, loaded from one of two tables and held in the
 * in-memory cache. Each factory method first looks in the cache under its own key. On a miss it
 * calls DataPortal.Fetch, whose criteria type decides which DataPortal_Fetch overload runs, and
 * stores the loaded list. It then passes the list through Filter with the caller's pattern and
 * count. The two lists use separate cache keys, so one is never returned in place of the other.
 */
namespace Albezo.CommonServices.Shared.NameValueLists
{
    using System;
    using System.Data;

    using Csla;
    using Csla.Data;
    using Microsoft.Practices.EnterpriseLibrary.Data;
    using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
    using Albezo.CommonServices.BO;
    using Albezo.CommonServices.CPCache;
    using Albezo.CommonServices.BO.Data;

    /// <summary>
    /// Both key and value are strings: the billing code and its description.
    /// </summary>
    [Serializable]
    public class BillingTypeNameValueList : CPNameValueListBase<String, String>
    {
        #region Constructor

        public BillingTypeNameValueList() { }
        #endregion

        #region Factory Methods

        /// <summary>
        /// A null pattern and a count of 0 are the defaults handed to Filter. The database is read
        /// only on a cache miss, and later calls reuse the stored list.
        /// </summary>
        public static BillingTypeNameValueList GetBillingTypeList(string pattern = null, int count = 0)
        {
            var result = MemCache<BillingTypeNameValueList>.CacheGet(CacheKeys.BillingTypeNameValueList, CacheRegion.Aspnet);
            if (result == null)
            {
                result = DataPortal.Fetch<BillingTypeNameValueList>();
                result.CachePut(CacheKeys.BillingTypeNameValueList, CacheRegion.Aspnet);
            }

            return Filter<BillingTypeNameValueList>(result, pattern, count);
        }

        public static BillingTypeNameValueList GetExpenseBillingTypeList(string pattern = null, int count = 0)
        {
            var result = MemCache<BillingTypeNameValueList>.CacheGet(CacheKeys.ExpenseBillingTypeNameValueList, CacheRegion.Aspnet);
            if (result == null)
            {
               // Passing the empty criteria object makes the data portal run the
               // DataPortal_Fetch(CriteriaGetExpenseBillingType) overload instead of the
               // parameterless one.
               result = DataPortal.Fetch<BillingTypeNameValueList>(new CriteriaGetExpenseBillingType());
                result.CachePut(CacheKeys.ExpenseBillingTypeNameValueList, CacheRegion.Aspnet);
            }

            return Filter<BillingTypeNameValueList>(result, pattern, count);
        }
        #endregion

        #region Data Access
        /// <summary>
        /// Runs for the criteria-less fetch. List-change events are off and the list is writable
        /// while rows are added, then both are switched back.
        /// </summary>
        protected void DataPortal_Fetch()
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            SqlDatabase database = CPUtilities.CreateDatabase();

            // Only the five listed codes qualify, compared upper-cased so lower-case stored codes
            // still match, and rows flagged deleted are skipped. There is no ORDER BY, so row
            // order is whatever the server returns.
            using (var cmd = CPUtilities.GetSqlStringCommand(database, "SELECT Code, Description FROM BillingType WITH (NOLOCK) WHERE UPPER(Code) IN ('D', 'H', 'MD', 'MH', 'F') AND Deleted=0x0"))
            {
                using (var dr = new CPSafeDataReader(database.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        Add(new NameValuePair(dr.GetString("Code"), dr.GetString("Description")));
                    }
                }
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Carries no data; its type alone selects the expense overload.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetExpenseBillingType : CPCriteriaBase<CriteriaGetExpenseBillingType>
        {
            internal CriteriaGetExpenseBillingType()
            {
            }
        }
        protected void DataPortal_Fetch(CriteriaGetExpenseBillingType criteria)
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            SqlDatabase database = CPUtilities.CreateDatabase();

            // Reads a different table from the other overload, keeps undeleted rows and sorts them
            // by Description.
            using (var cmd = CPUtilities.GetSqlStringCommand(database, "SELECT Code, Description FROM ExpenseBillingType WITH (NOLOCK) WHERE Deleted = 0 ORDER BY Description"))
            {
                using (var dr = new CPSafeDataReader(database.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        Add(new NameValuePair(dr.GetString("Code"), dr.GetString("Description")));
                    }
                }
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
        #endregion
    }
}
