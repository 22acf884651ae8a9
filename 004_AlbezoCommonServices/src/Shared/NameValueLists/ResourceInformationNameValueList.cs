/*
 * Loads the descriptive details of one resource, such as its names, workgroup, global workgroup,
 * language and base currency, through a stored procedure, and keeps the result in a memory cache
 * keyed by resource id. GetResourceInformation looks in the cache first and runs the data portal
 * fetch only on a miss, then stores the fetched list. The fetch adds one name-value pair per
 * returned row, each keyed by the requested resource id, and leaves the list read-only.
 */
using Csla;
using System;
using Albezo.CommonServices.CPCache;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data;
using System.Data.Common;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    [Serializable()]
    public class ResourceInformationNameValueList : CPNameValueListBase<System.Guid, ResourceInformationNameValueList.ResourceResult>
    {
        #region " GetList "

        public static ResourceInformationNameValueList GetResourceInformation(System.Guid resourceId)
        {
            var criteria = new SingleCriteria<ResourceInformationNameValueList, System.Guid>(resourceId);

            // The key joins the cache key prefix with the resource id, so each resource has its
            // own entry in the Resource region.
            var nvl = MemCache<ResourceInformationNameValueList>.CacheGet(CacheKeys.ResourceInformationNameValueList + resourceId, CacheRegion.Resource, false, CacheSerializer.Default);
            if (nvl == null)
            {
                nvl = DataPortal.Fetch<ResourceInformationNameValueList>(criteria);
                // An empty list from the fetch is cached as well, so a resource with no rows is
                // not queried again while that entry remains.
                nvl.CachePut(CacheKeys.ResourceInformationNameValueList + resourceId, CacheRegion.Resource, null, false, false, CacheSerializer.Default);
            }
            return nvl;
        }

        #endregion

        #region " DataPortal "

        protected void DataPortal_Fetch(SingleCriteria<ResourceInformationNameValueList, System.Guid> criteria)
        {
            // Change events are suppressed and writing is allowed only while rows are loaded; both
            // settings are turned back at the end of the fetch.
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            SqlDatabase db = CPUtilities.CreateDatabase();
            using (DbCommand dbCommand = CPUtilities.GetStoredProcCommand(db, "GetResourceInformation"))
            {
                // ResourceId
                db.AddInParameter(dbCommand, "@ResourceId", System.Data.DbType.Guid, criteria.Value);

                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
                {
                    while (dr.Read())
                    {
                        // Every pair uses the requested id as its key, so several returned rows
                        // give several pairs with the same key.
                        this.Add(new NameValuePair(criteria.Value, new ResourceResult(
                            criteria.Value,
                            dr.GetString("RName"),
                            dr.GetGuid("WorkgroupId"),
                            dr.GetString("WName"),
                            dr.GetGuid("GlobalWorkgroupId"),
                            dr.GetString("GName"),
                            dr.GetString("dbLanguage"),
                            dr.GetString("BaseCurrency"),
                            dr.GetString("AltRName"),
                            dr.GetString("WALTName")
                        )));
                    }
                }
            }

            // Once reading is done the list is made read-only again, so callers cannot add or
            // remove pairs.
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }
        #endregion

        [Serializable()]
        public class ResourceResult
        {
            public Guid ResourceId { get; set; }
            public string RName { get; set; }
            public Guid WorkgroupId { get; set; }
            public string WName { get; set; }
            public Guid GlobalWorkgroupId { get; set; }
            public string GName { get; set; }
            public string dbLanguage { get; set; }
            public string BaseCurrency { get; set; }

            public string AltRName { get; set; }
            public string WALTName { get; set; }

            /// <summary>
            /// Arguments arrive in the same order as the columns read in DataPortal_Fetch; the
            /// requested id is passed as resId.
            /// </summary>
            public ResourceResult(Guid resId, string resName, Guid wgId, string wgName, Guid gwgId, string gwgName, string lang, string curr, string resAlt, string wgAlt)
            {
                this.ResourceId = resId;
                this.RName = resName;
                this.WorkgroupId = wgId;
                this.WName = wgName;
                this.GlobalWorkgroupId = gwgId;
                this.GName = gwgName;
                this.dbLanguage = lang;
                this.BaseCurrency = curr;
                this.AltRName = resAlt;
                this.WALTName = wgAlt;
            }
        }
    }
}
