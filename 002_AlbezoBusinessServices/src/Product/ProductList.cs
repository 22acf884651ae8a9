/*
 * Builds a read-only collection of products from an open reader, with one ProductInfo per row.
 * NewList returns an empty list. GetProductList goes through the data portal to Child_Fetch, which
 * consumes every remaining row.
 */
using System;
using System.Data.Common;
using Csla;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO;

namespace Albezo.BusinessServices.Product
{
    [Serializable()]
    public class ProductList : CPReadOnlyListBase<ProductList, ProductInfo>
    {

        #region Factory Methods

        internal static ProductList NewList()
        {
            return new ProductList();
        }

        internal static ProductList GetProductList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<ProductList>(reader);
        }

        #endregion
        #region Child Data Access

        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Change notifications stay off, and the list stays unlocked, only while the rows
            // load; both are restored afterwards.
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            while (reader.Read())
            {
                Items.Add(ProductInfo.GetProductInfo(reader));
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        #endregion

    }
}
