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
    /// Represents the list of functions assigned to a resource.
    /// </summary>
    [Serializable]
    public class FunctionEntityList : CPBusinessListBase<FunctionEntityList, FunctionEntity>
    {
        #region Business Methods

        /// <summary>
        /// Creates a new FunctionEntity and 
        /// adds it to the underlying collection.     
        /// </summary>
        /// <returns>FunctionEntity object.</returns>
        public FunctionEntity NewItem()
        {
            // The new function takes its ResourceId from the owning resource, so this list must
            // already belong to a ResourceEntity; the cast fails otherwise.
            var item = DataPortal.CreateChild<FunctionEntity>(new SingleCriteria<FunctionEntity, ResourceEntity>((ResourceEntity)Parent));
            Add(item);
            return item;
        }

        #endregion // Business Methods

        #region Data Access

        /// <summary>
        /// Creates a new, empty collection object.
        /// </summary>
        /// <returns></returns>
        internal static FunctionEntityList NewList()
        {
            // The empty list has no parent yet; NewItem needs one before it is called.
            return new FunctionEntityList();
        }

        /// <summary>
        /// Loads a collection object from the database.
        /// </summary>
        /// <param name="reader">The reader.</param>
        /// <returns></returns>
        internal static FunctionEntityList GetList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<FunctionEntityList>(reader);
        }

        /// <summary>
        /// Fetches from data portal
        /// </summary>
        /// <param name="reader">The reader.</param>
        /// <remarks>This is called from FunctionEntityList.GetList</remarks>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // List change notifications stay off while rows load so bound views refresh once, not
            // once per row, and fetched items are not treated as user edits.
            RaiseListChangedEvents = false;

            // Each row of the reader becomes one function; an empty result leaves the list empty.
            while (reader.Read())
            {
                Add(FunctionEntity.GetItem(reader));
            }

            RaiseListChangedEvents = true;
        }
        #endregion // Data Access
    }
}
