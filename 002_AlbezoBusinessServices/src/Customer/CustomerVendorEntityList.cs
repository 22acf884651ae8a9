/*
 * A child collection of CustomerVendorEntity objects that is either filled from a reader or grown
 * one item at a time. New items take their CustomerId from the list's parent, which must be a
 * CustomerEntity.
 */
using System;

using System.Data.Common;
using System.Data.SqlClient;

using Albezo.BusinessServices;

using Albezo.CommonServices;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO;
using Csla.Data;
using Csla;


using Albezo.CommonServices.BO.Rules;

namespace Albezo.BusinessServices.Customer
{
    [Serializable]
    public class CustomerVendorEntityList : CPBusinessListBase<CustomerVendorEntityList, CustomerVendorEntity>
    {
        #region "Constructors"
        /// <summary>
        /// Marked as a child so it is saved along with its parent.
        /// </summary>
        public CustomerVendorEntityList() 
        {
            MarkAsChild();
        }
        #endregion

        #region "Child Management"

        /// <summary>
        /// Casts Parent to CustomerEntity, so a list with a parent of another type throws here; the
        /// new item is added before it is returned.
        /// </summary>
        public CustomerVendorEntity NewCustomerVendorEntityItem()
        {
            CustomerVendorEntity cv = DataPortal.CreateChild<CustomerVendorEntity>(new SingleCriteria<CustomerVendorEntity, CustomerEntity>((CustomerEntity) base.Parent));
            Add(cv);
            return cv;
        }

        #endregion

        #region "Commands"

        internal static CustomerVendorEntityList NewList()
        {
            return new CustomerVendorEntityList();
        }

        internal static CustomerVendorEntityList GetCustomerVendorEntityList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<CustomerVendorEntityList>(reader);
        }

        /// <summary>
        /// ListChanged events are off during the load so that each Add does not raise one; they are
        /// turned back on afterward. An empty reader leaves the list empty.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            RaiseListChangedEvents = false;
            while (reader.Read())
                this.Add(CustomerVendorEntity.GetCustomerVendorEntity(reader));

            RaiseListChangedEvents = true;
        }
        #endregion
    }
}
