/*
 * Supplies a read-only list of campaign cost items, pairing each row's Code with its Name for rows
 * whose Deleted flag is 0, ordered by name. GetList tries the in-memory cache under its key first.
 * On a miss it loads the list through the CSLA data portal and stores it under the same key, so
 * later calls can reuse that list.
 */
using System;
using System.Text;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.CPCache;
using Csla;

namespace Albezo.CommonServices.Shared.NameValueLists {
    /// <summary>
    /// Csla NameValueList class for CampaignCostItems
    /// </summary>
    [Serializable]
    public class CampaignCostItemNameValueList : CPNameValueListBase<Guid, String> {

        public static CampaignCostItemNameValueList GetList() {
            var nvl = MemCache<CampaignCostItemNameValueList>.CacheGet(CacheKeys.CampaignCostItemNameValueList);
            if (nvl == null) {
                nvl = Csla.DataPortal.Fetch<CampaignCostItemNameValueList>();
                // The list is stored under the same key that CacheGet uses above, so the next call
                // can find it.
                nvl.CachePut(CacheKeys.CampaignCostItemNameValueList);
            }
            return nvl;
        }

        /// <summary>Fetch method AKA DataPortal_Fetch</summary>
        protected void DataPortal_Fetch() {
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            var db = CPUtilities.CreateDatabase();
            var sb = new StringBuilder();
            sb.Append("SELECT Code, ");
            sb.Append("       Name  ");
            sb.Append("FROM   CampaignCostItem WITH (NOLOCK) ");
            sb.Append("WHERE Deleted = 0 ORDER BY Name ");

            using (var dbcmd = CPUtilities.GetSqlStringCommand(db, sb.ToString())) {
                using (var dr = new CPSafeDataReader(db.ExecuteReader(dbcmd))) {

                    while (dr.Read()) {
                        // The key is the Code column read with GetGuid, not a separate id column,
                        // so Code must hold Guid values for the read to succeed.
                        Add(new NameValuePair(dr.GetGuid("Code"), dr.GetString("Name")));
                    }
                }
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

    }

}
