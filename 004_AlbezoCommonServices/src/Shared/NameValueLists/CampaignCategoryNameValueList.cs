/*
 * Supplies a read-only list of campaign categories, mapping CampaignCategoryId to Name for rows
 * whose Deleted flag is 0, sorted by name. GetList looks in the in-memory cache under its cache
 * key first. Only when nothing is found does it load from the database through the CSLA data
 * portal and store the new list under the same key, so later calls can reuse it.
 */
using System;
using System.Text;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using Albezo.CommonServices.CPCache;

namespace Albezo.CommonServices.Shared.NameValueLists {
    /// <summary>
    /// Csla NameValueList class for CampaignCategories
    /// </summary>
    [Serializable]
    public class CampaignCategoryNameValueList : CPNameValueListBase<Guid, String> {

        public static CampaignCategoryNameValueList GetList() {
            var nvl = MemCache<CampaignCategoryNameValueList>.CacheGet(CacheKeys.CampaignCategoryNameValueList);
            // A null result from CacheGet means a cache miss, and only that case reaches the
            // database.
            if (nvl == null) {
                nvl = Csla.DataPortal.Fetch<CampaignCategoryNameValueList>();
                nvl.CachePut(CacheKeys.CampaignCategoryNameValueList);
            }
            return nvl;
        }

        /// <summary>Fetch method AKA DataPortal_Fetch</summary>
        protected void DataPortal_Fetch() {
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            var db = CPUtilities.CreateDatabase();
            var sb = new StringBuilder();
            sb.Append("SELECT CampaignCategoryId, ");
            sb.Append("       Name  ");
            sb.Append("FROM   CampaignCategory WITH (NOLOCK) ");
            sb.Append("WHERE Deleted = 0 ORDER BY Name ");

            using (var dbcmd = CPUtilities.GetSqlStringCommand(db, sb.ToString())) {
                using (var dr = new CPSafeDataReader(db.ExecuteReader(dbcmd))) {

                    while (dr.Read()) {
                        // Each row adds one pair, and the ORDER BY Name in the query sets the
                        // display order.
                        Add(new NameValuePair(dr.GetGuid("CampaignCategoryId"), dr.GetString("Name")));
                    }
                }
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

    }

}
