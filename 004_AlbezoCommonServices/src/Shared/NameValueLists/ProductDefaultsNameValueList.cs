/*
 * Loads a product's cost defaults, and optionally its price for a given code, into a read-only
 * list keyed by product id whose values are Result objects. GetProduct and GetProductsByCode each
 * pass a criteria object to the CSLA data portal, which runs the DataPortal_Fetch overload
 * matching that criteria type. The by-id fetch reads only the Product table and fills Price with 0
 * and Code with an empty string. The by-code fetch joins ProductCurrency to take the price and
 * code from the matching row. Both queries return the same six columns, so one Result constructor
 * serves both, and both fetches unlock the list to fill it and lock it again afterwards.
 */
using System;
using System.Data;
using System.Text;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using System.Data.Common;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// Returns the cost and price defaults of a product.
    /// </summary>
    [Serializable()]
    public class ProductDefaultsNameValueList : CPNameValueListBase<Guid, ProductDefaultsNameValueList.Result>
    {
        #region Factory Methods

        public static ProductDefaultsNameValueList GetList()
        {
            return Csla.DataPortal.Fetch<ProductDefaultsNameValueList>();
        }

        public static ProductDefaultsNameValueList GetProduct(Guid productId)
        {
            // The two-type-argument SingleCriteria is what sends the portal to the by-id
            // DataPortal_Fetch overload.
            return Csla.DataPortal.Fetch<ProductDefaultsNameValueList>(new SingleCriteria<ProductDefaultsNameValueList, Guid>(productId));
        }

        public static ProductDefaultsNameValueList GetProductsByCode(Guid productId, string code)
        {
            // The result is an empty list when no undeleted ProductCurrency row matches both the
            // product and the code.
            return Csla.DataPortal.Fetch<ProductDefaultsNameValueList>(new CriteriaGetProductsByCode(productId, code));
        }
        #endregion

        #region DataAccess

        protected void DataPortal_Fetch(SingleCriteria<ProductDefaultsNameValueList, Guid> criteria)
        {
            // Muting change events and lifting read-only lets Add fill the list. Both settings are
            // reversed once loading ends.
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            var db = CPUtilities.CreateDatabase();
            var strSQL = new System.Text.StringBuilder();
            // Price (0.0) and Code ('') are constant placeholders, so this query returns the same
            // columns as the by-code query. ISNULL turns a missing unit cost into 0 and a missing
            // currency into an empty string.
            strSQL.Append(" SELECT ProductId, 0.0 AS Price, ProductFixedUnitCost, ISNULL(ProductUnitCost, 0) AS ProductCost, ISNULL(ProductCurrency,'') As ProductCurrency, '' as Code ");
            strSQL.Append(" FROM Product  WITH (NOLOCK) ");
            strSQL.Append(" WHERE ProductId=@ProductId ");

            using (var command = CPUtilities.GetSqlStringCommand(db, strSQL.ToString()))
            {
                db.AddInParameter(command, "@ProductId", System.Data.DbType.Guid, criteria.Value);

                using (var reader = new Albezo.CommonServices.BO.Data.CPSafeDataReader(db.ExecuteReader(command)))
                {
                    // A product id with no matching Product row leaves the list empty.
                    while (reader.Read())
                    {
                        // The product id serves both as the key of the pair and as a field of the
                        // Result value.
                        this.Add(
                        new NameValuePair(reader.GetGuid("ProductId"),
                                          new Result(reader.GetGuid("ProductId"),
                                                                    reader.GetDecimal("Price"),
                                                                    reader.GetBoolean("ProductFixedUnitCost"),
                                                                    reader.GetDecimal("ProductCost"),
                                                                    reader.GetString("ProductCurrency"), reader.GetString("Code"))
                        )
                        );
                    }
                }
            }

            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        protected void DataPortal_Fetch(CriteriaGetProductsByCode criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            var db = CPUtilities.CreateDatabase();
            var strSQL = new System.Text.StringBuilder();
            strSQL.Append(" SELECT P.ProductId, ISNULL(PC.Price, 0) AS Price, P.ProductFixedUnitCost, ISNULL(P.ProductUnitCost, 0) AS ProductCost, ISNULL(P.ProductCurrency, '') As ProductCurrency, PC.Code ");
            // The join also requires the currency row's category to equal the product's own
            // category. Price rows filed under another category are therefore ignored even when
            // their code matches.
            strSQL.Append(" FROM Product P WITH (NOLOCK) INNER JOIN ProductCurrency PC WITH (NOLOCK) ON P.ProductId = PC.ProductId AND PC.ProductCategoryId = P.ProductCategoryId ");
            // deleted=0x0 skips price rows flagged as deleted. Price falls back to 0 only when
            // PC.Price is null, and Code is taken straight from the matching row.
            strSQL.Append(" WHERE P.ProductId=@ProductId AND  PC.deleted=0x0 AND PC.Code=@Code");

            using (var command = CPUtilities.GetSqlStringCommand(db, strSQL.ToString()))
            {
                db.AddInParameter(command, "@ProductId", System.Data.DbType.Guid, criteria.productId);
                // The code is sent as a DbType.String parameter rather than being built into the
                // SQL text.
                db.AddInParameter(command, "@Code", System.Data.DbType.String, criteria.code);

                using (var reader = new Albezo.CommonServices.BO.Data.CPSafeDataReader(db.ExecuteReader(command)))
                {
                    while (reader.Read())
                    {
                        this.Add(
                        new NameValuePair(reader.GetGuid("ProductId"),
                                          new Result(reader.GetGuid("ProductId"),
                                                                    reader.GetDecimal("Price"),
                                                                    reader.GetBoolean("ProductFixedUnitCost"),
                                                                    reader.GetDecimal("ProductCost"),
                                                                    reader.GetString("ProductCurrency"), reader.GetString("Code"))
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
        /// Plain serializable holder for the arguments of GetProductsByCode. Its type alone sends
        /// the portal to the by-code fetch.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetProductsByCode
        {
            internal Guid productId;
            internal string code;

            internal CriteriaGetProductsByCode(Guid productId, string code)
            {
                this.productId = productId;
                this.code = code;
            }
        }

        /// <summary>
        /// Read-only CSLA object that holds the six values of one fetched product row.
        /// </summary>
        [Serializable()]
        public class Result : CPReadOnlyBase<Result>
        {
            #region Business Properties and Methods

            public static readonly PropertyInfo<Guid> ProductIdProperty = RegisterProperty<Guid>(c => c.ProductId);
            public Guid ProductId
            {
                // ProductId and Price read through GetProperty, which applies CSLA's
                // read-authorization check. The other four properties use ReadProperty, which
                // skips that check.
                get { return GetProperty(ProductIdProperty); }
                private set { LoadProperty(ProductIdProperty, value); }
            }

            public static readonly PropertyInfo<decimal> PriceProperty = RegisterProperty<decimal>(c => c.Price);
            public decimal Price
            {
                get { return GetProperty(PriceProperty); }
                private set { LoadProperty(PriceProperty, value); }
            }

            public static readonly PropertyInfo<bool> ProductFixedUnitCostProperty = RegisterProperty<bool>(c => c.ProductFixedUnitCost);
            public bool ProductFixedUnitCost
            {
                get { return ReadProperty(ProductFixedUnitCostProperty); }
                // This public setter, like the others, uses LoadProperty, which stores the value
                // without running business rules.
                set { LoadProperty(ProductFixedUnitCostProperty, value); }
            }

            public static readonly PropertyInfo<decimal> ProductCostProperty = RegisterProperty<decimal>(c => c.ProductCost);
            public decimal ProductCost
            {
                get { return ReadProperty(ProductCostProperty); }
                set { LoadProperty(ProductCostProperty, value); }
            }

            public static readonly PropertyInfo<string> ProductCurrencyProperty = RegisterProperty<string>(c => c.ProductCurrency);
            public string ProductCurrency
            {
                get { return ReadProperty(ProductCurrencyProperty); }
                set { LoadProperty(ProductCurrencyProperty, value); }
            }

            public static readonly PropertyInfo<string> CodeProperty = RegisterProperty<string>(c => c.Code);
            public string Code
            {
                get { return ReadProperty(CodeProperty); }
                set { LoadProperty(CodeProperty, value); }
            }
            #endregion

            #region Constructor

            /// <summary>
            /// The empty constructor leaves every property at its default value.
            /// </summary>
            public Result() { }

            /// <summary>
            /// Assigns each argument to its matching property, in the same column order that both
            /// fetches read.
            /// </summary>
            public Result(Guid productId, decimal Price, bool productFixedUnitCost, decimal productCost, string productCurrency, string code)
            {
                this.ProductId = productId;
                this.Price = Price;
                this.ProductFixedUnitCost = productFixedUnitCost;
                this.ProductCost = productCost;
                this.ProductCurrency = productCurrency;
                this.Code = code;
            }

            #endregion
        }
    }
}
