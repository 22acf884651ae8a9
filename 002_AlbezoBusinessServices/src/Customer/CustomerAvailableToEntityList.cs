using System;
using System.Collections.Generic;
using System.Linq;
using Csla;
using Csla.Data;
using Csla.Serialization;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.Shared;
using Albezo.CommonServices.Extensions;
using Microsoft.Practices.EnterpriseLibrary.Data;
using System.Data.Common;


namespace Albezo.BusinessServices.Customer
{
    #region " Code to Complete "


    #region " Code required due to requirements"

    #region " Code attribuated to issues"
    #endregion " Code attribuated to issues "

    #endregion " Code required due to requirements"

    #endregion " Code to Complete "

    /// <summary>
    /// List entity of CustomerAvailableTo objects
    /// </summary>
    [Serializable]
    public class CustomerAvailableToEntityList : CPBusinessListBase<CustomerAvailableToEntityList, CustomerAvailableToEntity>
    {
        #region  " Client-Side - Code "

        #region " Code not to Change "

        /// <summary>
        /// Constructor, marks the list as a child.
        /// </summary>
        public CustomerAvailableToEntityList()
        {
            // As a child list, it saves only through the parent customer's transaction.
            MarkAsChild();           
        }

        #region " Methods "

        /// <summary>
        /// Create new entity in the CustomerAvailableToEntity list.
        /// </summary>
        /// <returns>the reference to created CustomerAvailableToEntity object.</returns>
        public CustomerAvailableToEntity NewCustomerAvailableToItem()
        {
            // Parent must be a CustomerEntity; the cast fails on a list that has no parent or a
            // parent of another type.
            var criteria = new SingleCriteria<CustomerAvailableToEntity, CustomerEntity>((CustomerEntity)Parent);
            CustomerAvailableToEntity tmpCustomerAvailableTo = DataPortal.CreateChild<CustomerAvailableToEntity>(criteria);
            Add(tmpCustomerAvailableTo);
            return tmpCustomerAvailableTo;
        }

        /// <summary>
        /// Factory method. Creates a new empty <see cref="CustomerAvailableToEntityList">list</see>.
        /// </summary>
        internal static CustomerAvailableToEntityList NewList()
        {
            return new CustomerAvailableToEntityList();
        }

        /// <summary>
        /// Find a specific Customer in the list specific for the Resource Id.
        /// </summary>
        /// <param name="id">The resource identifier.</param>
        /// <returns></returns>
        public bool FindItemByResourceId(Guid id)
        {
            foreach (var item in this)
            {
                // Compares Resource.Id and not DBValue; a duplicate pair is not blocked on insert,
                // so call this before adding.
                if (item.Resource.Id.Equals(id)) return true;
            }
            return false;
        }

        #endregion

        #endregion " Code not to Change "


        #endregion  " Client-Side - Code "

        #region  " Server-Side - Code "

        #region " Code not to Change "

        #region General

        /// <summary>
        /// Load business list.
        /// </summary>
        /// <param name="reader">DataReader access to determine the Data Base Object Source</param>
        internal static CustomerAvailableToEntityList GetCustomerAvailableToEntityList(CPSafeDataReader reader, Guid customerId)
        {
            return DataPortal.FetchChild<CustomerAvailableToEntityList>(reader, customerId);
        }

        #endregion General

        #region Data Access

        /// <summary>
        /// Populate the list.
        /// </summary>
        /// <param name="reader">Containing records to create the list from.</param>
        protected void Child_Fetch(CPSafeDataReader reader, Guid customerId)
        {
            // Change events are turned off during the bulk load so that bound controls are not
            // notified once per row; they are turned back on afterwards even when the reader is
            // empty, but not if a fetch throws.
            RaiseListChangedEvents = false;

            // Uses up the whole reader; a caller that shares the reader must have moved to this
            // result set first.
            while (reader.Read())
            {
                this.Add(CustomerAvailableToEntity.GetCustomerAvailableToEntity(reader, customerId));
            }
            RaiseListChangedEvents = true;
        }

        #endregion Data Access

        #endregion " Code not to Change "

        #endregion  " Server-Side - Code "
    }
}
