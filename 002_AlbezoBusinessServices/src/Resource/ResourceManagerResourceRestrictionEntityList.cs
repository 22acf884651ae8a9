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
    public class ResourceManagerResourceRestrictionEntityList : CPBusinessListBase<ResourceManagerResourceRestrictionEntityList, ResourceManagerResourceRestrictionEntity>
    {
        /// <summary>
        /// Adds a new ResourceManagerResourceRestrictionEntity to the collection.
        /// </summary>
        public ResourceManagerResourceRestrictionEntity NewItem()
        {
            // Parent must be a ResourceEntity; the cast throws if the list is not a child of one,
            // and a null Parent gives a null criteria value that fails in Child_Create.
            var result = DataPortal.CreateChild<ResourceManagerResourceRestrictionEntity>(new SingleCriteria<ResourceManagerResourceRestrictionEntity, ResourceEntity>((ResourceEntity)Parent));
            // Adding marks the list dirty, so the new item is inserted when the parent saves.
            Add(result);
            return result;
        }

        #region Synchronous Factory Methods
        /// <summary>
        /// Creates a new, empty <see cref="ResourceManagerResourceRestrictionEntityList"/>.
        /// </summary>
        internal static ResourceManagerResourceRestrictionEntityList NewList()
        {
            return new ResourceManagerResourceRestrictionEntityList();
        }

        internal static ResourceManagerResourceRestrictionEntityList GetList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<ResourceManagerResourceRestrictionEntityList>(reader);
        }
        #endregion //Synchronous Factory Methods

        #region Data Access

        /// <summary>
        /// Loads a ResourceManagerResourceRestrictionEntityList collection from the database.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // List change events are held off while loading, so bound controls are not redrawn
            // once per row; an empty reader leaves the list empty.
            RaiseListChangedEvents = false;
            while (reader.Read())
            {
                // Each item reads the current row only and does not advance the reader, so this
                // loop alone moves it forward.
                Add(ResourceManagerResourceRestrictionEntity.GetItem(reader));
            }
            RaiseListChangedEvents = true;
        }

        #endregion //Data Access
    }
}
