/*
 * Holds one read-only product row: its identifier, status and number. The owning list calls
 * GetProductInfo with a reader already positioned on a row. The data portal routes that reader to
 * Child_Fetch, which copies the current row's columns into the properties through LoadProperty.
 * Nothing here advances the reader, so the caller decides which row is read.
 */
using System;
using System.Data.Common;
using Csla;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;

namespace Albezo.BusinessServices.Product
{
    [Serializable()]
    public class ProductInfo : CPReadOnlyBase<ProductInfo>
    {

        #region Business Methods

        public static readonly PropertyInfo<IdentityField<Guid>> ProductIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.ProductId);
        public IdentityField<Guid> ProductId
        {
            get
            {
                return GetProperty(ProductIdProperty);
            }
        }

        /// <summary>
        /// The status is built from the row's Code and Description columns rather than from a
        /// status id column.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> ProductStatusProperty = RegisterProperty<IdentityField<Guid>>(p => p.ProductStatus);
        public IdentityField<Guid> ProductStatus
        {
            get
            {
                return GetProperty(ProductStatusProperty);
            }
        }

        public static readonly PropertyInfo<string> ProductNumberProperty = RegisterProperty<string>(p => p.ProductNumber);
        public string ProductNumber
        {
            get
            {
                return GetProperty(ProductNumberProperty);
            }
        }

        #endregion
        #region Factory Methods

        /// <summary>
        /// Callers must have called Read on the reader first, because Child_Fetch reads the current
        /// row as it stands.
        /// </summary>
        internal static ProductInfo GetProductInfo(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<ProductInfo>(reader);
        }

        #endregion
        #region Child Data Access

        protected void Child_Fetch(CPSafeDataReader reader)
        {
            LoadProperty(ProductIdProperty, reader.GetIdentityField("ProductId", "ProductName"));
            LoadProperty(ProductStatusProperty, reader.GetIdentityField("Code", "Description"));
            LoadProperty(ProductNumberProperty, reader.GetString("ProductNumber"));
        }
        #endregion

    }
}
