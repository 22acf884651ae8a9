using System;
using Albezo.BusinessServices.Resource;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.BusinessServices.Resource
{
    /// <summary>
    /// Custom businessEntity template to be used as payloads (parameters and
    /// resturn types) of service interface methods.
    /// </summary>
    [Serializable]
    public class ResourceManagerWorkgroupRestrictionEntityList : CPBusinessListBase<ResourceManagerWorkgroupRestrictionEntityList, ResourceManagerWorkgroupRestrictionEntity>
    {
        #region Data Access

        /// <summary>
        /// Loads a ResourceManagerWorkgroupRestrictionEntityList collection from the database.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Suppresses per-row list change events during load; they are turned back on even when
            // no rows are read.
            RaiseListChangedEvents = false;
            while (reader.Read())
            {
                // GetItem does not call Read, so each row yields exactly one item.
                Add(ResourceManagerWorkgroupRestrictionEntity.GetItem(reader));
            }
            RaiseListChangedEvents = true;
        }

        #endregion //Data Access

        /// <summary>
        /// Adds a new ResourceManagerWorkgroupRestrictionEntity to the collection.
        /// </summary>
        public ResourceManagerWorkgroupRestrictionEntity NewItem()
        {
            // Requires the list's Parent to be a ResourceEntity, whose ResourceId becomes the
            // manager of the new row.
            var result = DataPortal.CreateChild<ResourceManagerWorkgroupRestrictionEntity>(new SingleCriteria<ResourceManagerWorkgroupRestrictionEntity, ResourceEntity>((ResourceEntity)Parent));
            Add(result);
            return result;
        }

        #region Synchronous Factory Methods
        /// <summary>
        /// Creates a new, empty <see cref="ResourceManagerWorkgroupRestrictionEntityList"/>.
        /// </summary>
        internal static ResourceManagerWorkgroupRestrictionEntityList NewList()
        {
            return new ResourceManagerWorkgroupRestrictionEntityList();
        }

        internal static ResourceManagerWorkgroupRestrictionEntityList GetList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<ResourceManagerWorkgroupRestrictionEntityList>(reader);
        }
        #endregion //Synchronous Factory Methods
    }
}
