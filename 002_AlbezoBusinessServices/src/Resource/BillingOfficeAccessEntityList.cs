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
    public class BillingOfficeAccessEntityList : CPBusinessListBase<BillingOfficeAccessEntityList, BillingOfficeAccessEntity>
    {
        /// <summary>
        /// Adds a new BillingOfficeAccessEntity to the collection.
        /// </summary>
        public BillingOfficeAccessEntity NewItem()
        {
            // The cast requires a ResourceEntity parent, whose ResourceId becomes AccessResourceID
            // of the new entry.
            var result = DataPortal.CreateChild<BillingOfficeAccessEntity>(new SingleCriteria<BillingOfficeAccessEntity, ResourceEntity>((ResourceEntity)Parent));
            Add(result);
            return result;
        }
 
        #region Synchronous Factory Methods
        /// <summary>
        /// Creates a new, empty <see cref="BillingOfficeAccessEntityList"/>.
        /// </summary>
        internal static BillingOfficeAccessEntityList NewList()
        {
            return new BillingOfficeAccessEntityList();
        }

        internal static BillingOfficeAccessEntityList GetList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<BillingOfficeAccessEntityList>(reader);
        }
        #endregion //Synchronous Factory Methods

        #region Data Access

        /// <summary>
        /// Loads a BillingOfficeAccessEntityList collection from the database.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Events stay off while rows load, so listeners see one settled list rather than one
            // change per row.
            RaiseListChangedEvents = false;
            while (reader.Read())
            {
                Add(BillingOfficeAccessEntity.GetItem(reader));
            }
            RaiseListChangedEvents = true;
        }

        #endregion //Data Access
    }
}
