namespace Albezo.BusinessServices.Customer
{
    using System;
    using System.Data.Common;
    using Csla;
    using Csla.Data;
    using Albezo.CommonServices.BO;
    using Albezo.CommonServices.BO.Data;

    /// <summary>
    /// The Customer Sales Status History List
    /// </summary>
    [Serializable]
    public class CustomerSalesStatusHistoryEntityList : CPBusinessListBase<CustomerSalesStatusHistoryEntityList, CustomerSalesStatusHistoryEntity>
    {
        #region Factory methods

        /// <summary>
        /// Creates an empty child list.
        /// </summary>
        public CustomerSalesStatusHistoryEntityList()
        {
            // A child list: it is loaded and saved only through its parent customer.
            MarkAsChild();
        }

        /// <summary>
        /// New Customer Sales Status History Item
        /// </summary>
        /// <returns></returns>
        public CustomerSalesStatusHistoryEntity NewCustomerSalesStatusHistoryItem()
        {
            // Parent must be a CustomerEntity, or the cast throws; the new item takes its
            // CustomerId.
            CustomerSalesStatusHistoryEntity newItem = DataPortal.CreateChild<CustomerSalesStatusHistoryEntity>(new SingleCriteria<CustomerSalesStatusHistoryEntity, CustomerEntity>((CustomerEntity)Parent));
            // Adding the item makes the list track it as new, so it is inserted when the parent
            // saves.
            this.Add(newItem);
            return newItem;
        }

        #region Create

        /// <summary>
        /// Create empty list
        /// </summary>
        internal static CustomerSalesStatusHistoryEntityList NewList()
        {
            return new CustomerSalesStatusHistoryEntityList();
        }
        #endregion

        #region Fetch

        /// <summary>
        /// Gets the CustomerSalesStatusHistoryList child list.
        /// </summary>
        internal static CustomerSalesStatusHistoryEntityList GetCustomerSalesStatusHistoryEntityList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<CustomerSalesStatusHistoryEntityList>(reader);
        }

        /// <summary>
        /// Fetches the child list.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Change notifications are turned off while the list is being filled, so bound
            // controls are not told about every row.
            RaiseListChangedEvents = false;

            // An empty result leaves the list empty.
            while (reader.Read())
            {
                Add(CustomerSalesStatusHistoryEntity.GetCustomerSalesStatusHistoryEntity(reader));
            }

            // Notifications are switched back on once all rows are loaded.
            RaiseListChangedEvents = true;
        }
        #endregion

        #endregion
    }
}
