/*
 * Holds the ProductCurrencyEntity children of a product. New items are created through the list,
 * so they take their product and category ids from the list's parent. Existing items are loaded by
 * turning every remaining row of a reader into one entity. FindItem searches the loaded items by
 * key.
 */
using System;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla.Data;

using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

using Csla;
using Csla.Core;
 
namespace Albezo.BusinessServices.Product
{
    /// <summary>
    /// Represents a collection of ProductCurrencyEntity objects.
    /// </summary>
    [Serializable()]
    public class ProductCurrencyEntityList : CPBusinessListBase<ProductCurrencyEntityList, ProductCurrencyEntity>
    {
        #region Factory Methods
        /// <summary> Create a list of child objects. </summary>
        public ProductCurrencyEntityList()
        {
            // The list is marked as a child so that it is saved as part of its parent product.
            MarkAsChild();
        }

        /// <summary> Add a new ProductCurrencyEntity. </summary>
        /// <returns> The new ProductCurrencyEntity. </returns>
        public ProductCurrencyEntity NewProductCurrencyItem()
        {
            // The parent is cast to ProductEntity. A parent of another type throws
            // InvalidCastException, and a list with no parent passes a null value on, which makes
            // Child_Create fail. Add then attaches the new item to this list.
            ProductCurrencyEntity ProductCurrencyEntityItem = DataPortal.CreateChild<ProductCurrencyEntity>(new SingleCriteria<ProductCurrencyEntity, ProductEntity>((ProductEntity)base.Parent));
            Add(ProductCurrencyEntityItem);
            return ProductCurrencyEntityItem;
        }

        internal static ProductCurrencyEntityList NewProductCurrencyList()
        {
            return new ProductCurrencyEntityList();
        }

        /// <summary>
        /// Finds the item.
        /// </summary>
        /// <param name="ProductCurrencyId">The ProductCurrency id.</param>
        public ProductCurrencyEntity FindItem(System.Guid ProductCurrencyId)
        {
            // This is a linear scan that returns the first item whose key matches, or null when
            // none does, which includes an empty list.
            foreach (ProductCurrencyEntity ProductCurrencyEntityItem in this)
            {
                if (ProductCurrencyEntityItem.ProductCurrencyId.Equals(ProductCurrencyId))
                    return ProductCurrencyEntityItem;
            }
            return null;
        }

        #endregion
        #region Factory Methods

        internal static ProductCurrencyEntityList GetProductCurrencyEntityList(SafeDataReader reader)
        {
            return DataPortal.FetchChild<ProductCurrencyEntityList>(reader);
        }

        #endregion

        #region Data Access - Fetch

        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Change notifications are off while rows load, so adding each row raises no
            // ListChanged event. If an exception occurs mid-loop, they stay off.
            RaiseListChangedEvents = false;
            // The loop reads until the reader is exhausted, and each row becomes one entity.
            while (reader.Read())
            {
                Add(ProductCurrencyEntity.GetProductCurrencyEntity(reader));
            }
            RaiseListChangedEvents = true;
        }

        #endregion

    }
}
