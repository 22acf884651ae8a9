using System;
using System.Data.Common;
using Csla;
using Csla.Core;
using Csla.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.BusinessServices.Resource
{
    /// <summary>
    /// Represents the list of features assigned to a resource.
    /// </summary>
    [Serializable]
    public class FeatureEntityList : CPBusinessListBase<FeatureEntityList, FeatureEntity>
    {
        #region Business Methods

        /// <summary>
        /// Creates a new FeatureEntity and 
        /// adds it to the underlying collection.     
        /// </summary>
        /// <returns>FeatureEntity object.</returns>
        public FeatureEntity NewItem()
        {
            // The new feature takes its ResourceId from the owning resource, so this list must
            // already belong to a ResourceEntity; the cast fails otherwise.
            var item = DataPortal.CreateChild<FeatureEntity>(new SingleCriteria<FeatureEntity, ResourceEntity>((ResourceEntity)Parent));
            Add(item);
            return item;
        }

        #endregion // Business Methods

        #region Data Access

        /// <summary>
        /// Creates a new, empty collection object.
        /// </summary>
        /// <returns></returns>
        internal static FeatureEntityList NewList()
        {
            // The empty list has no parent yet; NewItem needs one before it is called.
            return new FeatureEntityList();
        }

        /// <summary>
        /// Loads a collection object from the database.
        /// </summary>
        /// <param name="reader">The reader.</param>
        /// <returns></returns>
        internal static FeatureEntityList GetList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<FeatureEntityList>(reader);
        }

        /// <summary>
        /// Fetches from data portal
        /// </summary>
        /// <param name="reader">The reader.</param>
        /// <remarks>This is called from FeatureEntityList.GetList</remarks>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // List change notifications stay off while rows load so bound views refresh once, not
            // once per row, and fetched items are not treated as user edits.
            RaiseListChangedEvents = false;

            // Each row of the reader becomes one feature; an empty result leaves the list empty.
            while (reader.Read())
            {
                Add(FeatureEntity.GetItem(reader));
            }

            RaiseListChangedEvents = true;
        }
        #endregion // Data Access
    }
}
