/*
 * Loads the products that may be shown on engagements and whose open/close date window includes
 * today. They are kept in a read-only list keyed by product id, with each Result holding the full
 * product row. The single factory method calls the CSLA data portal without criteria, which runs
 * the parameterless DataPortal_Fetch. That fetch builds one SQL query that filters out deleted
 * products and those not flagged for engagements, applies the date window and sorts by name. Rows
 * are added in reader order, so the list keeps that name order.
 */
using System;
using System.Data;
using System.Text;
using Csla;
using Albezo.CommonServices.BO;
using System.Data.Common;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// Returns the products currently available on engagements, sorted by name.
    /// </summary>
    [Serializable()]
    public class ProductNameForEngagementNameValueList : CPNameValueListBase<Guid, ProductNameForEngagementNameValueList.Result>
    {

        #region Factory Methods

        public static ProductNameForEngagementNameValueList GetProductsForEngagement()
        {
            // No criteria object is passed, so the portal calls the parameterless DataPortal_Fetch
            // below.
            return Csla.DataPortal.Fetch<ProductNameForEngagementNameValueList>();
        }
        #endregion

        #region DataAccess

        protected void DataPortal_Fetch()
        {
            // Change events are muted and read-only is lifted so Add can fill the list. Both are
            // set back after the reader has been drained.
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            var db = CPUtilities.CreateDatabase();
            var strSQL = new System.Text.StringBuilder(512);
            // All twelve selected columns are copied into each Result, in the same order as the
            // constructor's parameters.
            strSQL.Append(" SELECT ProductCategoryId,ProductId,ProductName,ProductDescription,ProductStatus, ");
            strSQL.Append("        ProductNumber,ProductOpenDate,ProductCloseDate,ProductManager,ProductUnitCost, ");
            strSQL.Append("        ProductFixedUnitCost,ProductCurrency ");
            strSQL.Append(" FROM Product P  WITH (NOLOCK) ");
            // DELETED = 0 drops deleted products, and ShowOnEng=1 keeps only the products flagged
            // for engagements.
            strSQL.Append("        WHERE  DELETED = 0 AND ShowOnEng=1  ");
            // In the date window, a null open date counts as open from the start and a null close
            // date as never closing. The four OR branches cover both dates null, only the open
            // date null, only the close date null, and neither null.
            strSQL.Append("        AND ((ProductOpenDate IS NULL AND ProductCloseDate IS NULL) ");
            // DATEDIFF(DAY, GETDATE(), d) counts day boundaries from today to d. So >= 0 on the
            // close date keeps products that close today or later, while a product that closed
            // yesterday gives -1 and is dropped.
            strSQL.Append("        OR (ProductOpenDate IS NULL AND DATEDIFF(DAY, GETDATE(), ProductCloseDate) >= 0 )  ");
            // <= 0 on the open date keeps products that opened today or earlier, so one opening in
            // two days gives 2 and is excluded. Because whole days are compared, the time of day
            // in GETDATE() and in the stored dates does not affect the result.
            strSQL.Append("        OR (ProductCloseDate IS NULL AND DATEDIFF(DAY, GETDATE(), ProductOpenDate) <= 0 )  ");
            // When both dates are set, both tests must pass, so today must fall inside the
            // open-to-close range with both ends included. For example, open 3 days ago and close
            // in 5 days gives -3 and 5, and the product is kept.
            strSQL.Append("        OR (ProductOpenDate IS NOT NULL AND ProductCloseDate IS NOT NULL  ");
            strSQL.Append("        AND DATEDIFF(DAY, GETDATE(), ProductOpenDate) <= 0 AND DATEDIFF(DAY, GETDATE(), ProductCloseDate) >= 0))  ");
            // Sorting in SQL is what orders the list by name, because Add keeps the reader's
            // order.
            strSQL.Append(" ORDER BY ProductName ");

            using (var command = CPUtilities.GetSqlStringCommand(db, strSQL.ToString()))
            {
                using (var reader = new Albezo.CommonServices.BO.Data.CPSafeDataReader(db.ExecuteReader(command)))
                {
                    while (reader.Read())
                    {
                        // The product id is both the key of each pair and a field of its Result.
                        // ProductStatus and ProductManager are read as Guids, and the two dates
                        // are read as SmartDate values.
                        this.Add(
                        new NameValuePair(reader.GetGuid("ProductId"),
                                          new Result(reader.GetGuid("ProductCategoryId"),
                                                                    reader.GetGuid("ProductId"),
                                                                    reader.GetString("ProductName"),
                                                                    reader.GetString("ProductDescription"),
                                                                    reader.GetGuid("ProductStatus"),
                                                                    reader.GetString("ProductNumber"),
                                                                    reader.GetSmartDate("ProductOpenDate"),
                                                                    reader.GetSmartDate("ProductCloseDate"),
                                                                    reader.GetGuid("ProductManager"),
                                                                    reader.GetDecimal("ProductUnitCost"),
                                                                    reader.GetBoolean("ProductFixedUnitCost"),
                                                                    reader.GetString("ProductCurrency"))
                        )
                        );
                    }
                }
            }

            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        #endregion

        /// <summary>
        /// Read-only CSLA object that carries one product row from the engagement query.
        /// </summary>
        [Serializable()]
        public class Result : CPReadOnlyBase<Result>
        {
            #region Business Properties and Methods

            public static readonly PropertyInfo<Guid> ProductCategoryIdProperty = RegisterProperty<Guid>(c => c.ProductCategoryId);
            public Guid ProductCategoryId
            {
                // Every getter in this class uses GetProperty, so reads go through CSLA's property
                // authorization. Every setter uses LoadProperty, which stores the value without
                // running business rules.
                get { return GetProperty(ProductCategoryIdProperty); }
                set { LoadProperty(ProductCategoryIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> ProductIdProperty = RegisterProperty<Guid>(c => c.ProductId);
            public Guid ProductId
            {
                get { return GetProperty(ProductIdProperty); }
                set { LoadProperty(ProductIdProperty, value); }
            }

            public static readonly PropertyInfo<string> ProductNameProperty = RegisterProperty<string>(c => c.ProductName);
            public string ProductName
            {
                get { return GetProperty(ProductNameProperty); }
                set { LoadProperty(ProductNameProperty, value); }
            }

            public static readonly PropertyInfo<string> ProductDescriptionProperty = RegisterProperty<string>(c => c.ProductDescription);
            public string ProductDescription
            {
                get { return GetProperty(ProductDescriptionProperty); }
                set { LoadProperty(ProductDescriptionProperty, value); }
            }

            public static readonly PropertyInfo<Guid> ProductStatusProperty = RegisterProperty<Guid>(c => c.ProductStatus);
            public Guid ProductStatus
            {
                get { return GetProperty(ProductStatusProperty); }
                set { LoadProperty(ProductStatusProperty, value); }
            }

            public static readonly PropertyInfo<string> ProductNumberProperty = RegisterProperty<string>(c => c.ProductNumber);
            public string ProductNumber
            {
                get { return GetProperty(ProductNumberProperty); }
                set { LoadProperty(ProductNumberProperty, value); }
            }

            public static readonly PropertyInfo<SmartDate> ProductOpenDateProperty = RegisterProperty<SmartDate>(c => c.ProductOpenDate);
            public SmartDate ProductOpenDate
            {
                get { return GetProperty(ProductOpenDateProperty); }
                set { LoadProperty(ProductOpenDateProperty, value); }
            }

            public static readonly PropertyInfo<SmartDate> ProductCloseDateProperty = RegisterProperty<SmartDate>(c => c.ProductCloseDate);
            public SmartDate ProductCloseDate
            {
                get { return GetProperty(ProductCloseDateProperty); }
                set { LoadProperty(ProductCloseDateProperty, value); }
            }

            public static readonly PropertyInfo<Guid> ProductManagerProperty = RegisterProperty<Guid>(c => c.ProductManager);
            public Guid ProductManager
            {
                get { return GetProperty(ProductManagerProperty); }
                set { LoadProperty(ProductManagerProperty, value); }
            }

            public static readonly PropertyInfo<decimal> ProductUnitCostProperty = RegisterProperty<decimal>(c => c.ProductUnitCost);
            public decimal ProductUnitCost
            {
                get { return GetProperty(ProductUnitCostProperty); }
                set { LoadProperty(ProductUnitCostProperty, value); }
            }

            public static readonly PropertyInfo<bool> ProductFixedUnitCostProperty = RegisterProperty<bool>(c => c.ProductFixedUnitCost);
            public bool ProductFixedUnitCost
            {
                get { return GetProperty(ProductFixedUnitCostProperty); }
                set { LoadProperty(ProductFixedUnitCostProperty, value); }
            }

            public static readonly PropertyInfo<string> ProductCurrencyProperty = RegisterProperty<string>(c => c.ProductCurrency);
            public string ProductCurrency
            {
                get { return GetProperty(ProductCurrencyProperty); }
                set { LoadProperty(ProductCurrencyProperty, value); }
            }

            #endregion

            #region Constructor

            /// <summary>
            /// The empty constructor leaves every property at its default value.
            /// </summary>
            public Result() { }

            /// <summary>
            /// Assigns each argument to the property of the same name, in the order that the fetch
            /// reads the columns.
            /// </summary>
            public Result(Guid productCategoryId,
                Guid productId,
                string productName,
                string productDescription,
                Guid productStatus,
                string productNumber,
                SmartDate productOpenDate,
                SmartDate productCloseDate,
                Guid productManager,
                decimal productUnitCost,
                bool productFixedUnitCost,
                string productCurrency)
            {
                this.ProductCategoryId = productCategoryId;
                this.ProductId = productId;
                this.ProductName = productName;
                this.ProductDescription = productDescription;
                this.ProductStatus = productStatus;
                this.ProductNumber = productNumber;
                this.ProductOpenDate = productOpenDate;
                this.ProductCloseDate = productCloseDate;
                this.ProductManager = productManager;
                this.ProductUnitCost = productUnitCost;
                this.ProductFixedUnitCost = productFixedUnitCost;
                this.ProductCurrency = productCurrency;

            }
            #endregion
        }
    }
}
