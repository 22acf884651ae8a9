/*
 * Provides the non-deleted tax schedules with Status 1 as a read-only list of Guids and names,
 * sorted by name and cached. GetList returns the cached list when one is present, and otherwise
 * loads the list through the data portal and stores it under its cache key.
 */
using System;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.CPCache;
using System.Text;
using Csla;
using System.Data.Common;
using System.Data;
using Albezo.CommonServices.BO.Data;


namespace Albezo.CommonServices.Shared.NameValueLists
{
    [Serializable()]
    public class TaxScheduleNameValueList : CPNameValueListBase<Guid, string>
    {
        public static TaxScheduleNameValueList GetList()
        {
            var output = MemCache<TaxScheduleNameValueList>.CacheGet(CacheKeys.TaxScheduleNameValueList);

            // An empty result is still a non-null list and gets cached, so later calls return it
            // without querying again while it stays in the cache.
            if (output == null)
            {
                output = DataPortal.Fetch<TaxScheduleNameValueList>();
                output.CachePut(CacheKeys.TaxScheduleNameValueList);
            }

            return output;
        }

        #region Data Access
        protected void DataPortal_Fetch()
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
            var db = CPUtilities.CreateDatabase();
            StringBuilder sqlCommand = new StringBuilder();
            // Rows are sorted by Name in SQL, so the list keeps that order as each pair is added.
            sqlCommand.Append("SELECT TaxScheduleId, Name FROM TaxSchedule WITH (NOLOCK) WHERE Deleted=0 AND Status=1 ORDER BY Name");
            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sqlCommand.ToString()))
            {
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        this.Add(new NameValuePair(dr.GetGuid("TaxScheduleId"),
                            dr.GetString("Name")));
                    }
                }
            }
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }
        #endregion Data Access
    }
}
