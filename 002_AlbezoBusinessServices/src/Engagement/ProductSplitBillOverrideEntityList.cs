/*
 * Keeps a product's split-bill override children, which start empty, load row by row from a data
 * reader or grow through NewItem. NewItem gives each new child the parent product's engagement
 * product ID. FindSplitBillOverride searches the list by engagement product and customer.
 */
using System;
using System.Data.SqlClient;
using Csla;
using Csla.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.BusinessServices.Engagement
{
	/// <summary>
    /// ProductSplitBillOverrideEntityList
	/// </summary>
	[Serializable()]
    public class ProductSplitBillOverrideEntityList : CPBusinessListBase<ProductSplitBillOverrideEntityList, ProductSplitBillOverrideEntity>
	{

		#region Business Methods	
		public ProductSplitBillOverrideEntity NewItem()
		{
			// Parent must be a ProductEntity; any other parent makes the cast throw
			// InvalidCastException.
			ProductSplitBillOverrideEntity item = DataPortal.CreateChild<ProductSplitBillOverrideEntity>( ((ProductEntity)(object) Parent).EngagementProductId);
			Add(item);
			return item;
		}


        /// <summary>
        /// Linear search that returns the first match on both IDs, or null when none matches or the
        /// list is empty.
        /// </summary>
        public ProductSplitBillOverrideEntity FindSplitBillOverride(Guid engagementProductID, Guid customerId)
        {
            foreach (ProductSplitBillOverrideEntity splitBillOverride in this)
            {
                if (splitBillOverride.EngagementProductID.Equals(engagementProductID))
                {
                    if (splitBillOverride.CustomerId.Id.Equals(customerId))
                    {
                        return splitBillOverride;
                    }
                }
            }

            return null;
        }
		#endregion

		#region Factory Methods

		internal static ProductSplitBillOverrideEntityList NewList()
		{
			return new ProductSplitBillOverrideEntityList();
		}

		internal static ProductSplitBillOverrideEntityList GetList(CPSafeDataReader reader)
		{
			return DataPortal.FetchChild<ProductSplitBillOverrideEntityList>(reader);
		}

		#endregion

		#region Data Access

		protected void Child_Fetch(CPSafeDataReader reader)
		{
            // Events are suppressed so that loading many rows raises no per-row list
            // notifications.
            RaiseListChangedEvents = false;
            while (reader.Read())
                Add(ProductSplitBillOverrideEntity.GetItem(reader));
            RaiseListChangedEvents = true;
		}

		#endregion

	}
}
