/*
 * Loads a read-only list of products keyed by Guid, in one of two shapes chosen by which criteria
 * object reaches the data portal. GetProducts wraps a search string in CriteriaGetProducts and
 * yields products that are open today, not deleted and flagged for opportunities, keyed by product
 * id. GetList wraps an opportunity id and a row cap in CriteriaGetList and yields that
 * opportunity's detail rows joined with product, opportunity and customer names, keyed by detail
 * id. Both fetch methods unlock the list, fill it from a reader with Result objects as the values,
 * then lock it again.
 */
using System;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using System.Data.Common;
using System.Data;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Csla;
using System.Text;
using System.Xml.Serialization;
namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// NameValueList should only be used to obtain a list in the form of key/name
    /// pairs. Do not use this class to return multiple fields of data for each item
    /// in the collection, since all it returns are key / name pairs. The recommended
    /// way to obtain more than key/name is to create a class inheriting from CPReadOnlyCollectionBase
    /// and it's inner class CPReadOnlyBase and return back your data that way.
    /// </summary>
    [Serializable()]
    public class OpportunityProductsNameValueList : CPNameValueListBase<System.Guid, OpportunityProductsNameValueList.Result>
    {
        #region Criteria
        /// <summary>
        /// Criteria for searching products by name
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetProducts : CPCriteriaBase<CriteriaGetProducts>
        {
            /// <summary>
            /// Registered with CSLA so the value travels with the criteria object through the data
            /// portal; the fetch reads its Length, and an empty string means no name filter is
            /// added to the query.
            /// </summary>
            public static readonly PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            internal string SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }
            internal CriteriaGetProducts()
            {
            }

            internal CriteriaGetProducts(string searchString)
            {
                SearchString = searchString;
            }
        }
        /// <summary>
        /// Criteria for getting product list
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetList : CPCriteriaBase<CriteriaGetList>
        {
            /// <summary>
            /// The opporutnity id to get products for
            /// </summary>
            public static readonly PropertyInfo<Guid> OpportunityProperty = RegisterProperty<Guid>(c => c.OpportunityId);
            internal Guid OpportunityId
            {
                get { return ReadProperty(OpportunityProperty); }
                set { LoadProperty(OpportunityProperty, value); }
            }
            /// <summary>
            /// Max Records to retrieves
            /// </summary>
            public static readonly PropertyInfo<int> MaxRecordsProperty = RegisterProperty<int>(c => c.MaxRecords);
            /// <summary>
            /// Stored as int although GetList takes an Int16, so values lie between -32768 and
            /// 32767; zero or any negative value means no row cap.
            /// </summary>
            internal int MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }

            internal CriteriaGetList()
            {
            }

            internal CriteriaGetList(Guid opportunityId, Int16 maxRecords)
            {
                OpportunityId = opportunityId;
                MaxRecords = maxRecords;
            }
        }
        #endregion
        
        #region Factory Methods
        /// <summary>
        /// Returns the currently open products shown on opportunities whose name matches the search string.
        /// </summary>
        public static OpportunityProductsNameValueList GetProducts(string searchString)
        {
            CriteriaGetProducts crit = new CriteriaGetProducts(searchString);
            // DataPortal.Fetch picks the DataPortal_Fetch overload whose parameter type matches
            // the criteria object, here the CriteriaGetProducts one.
            return DataPortal.Fetch<OpportunityProductsNameValueList>(crit);
        }
        /// <summary>
        /// Returns the product details of an opportunity.
        /// </summary>
        public static OpportunityProductsNameValueList GetList(Guid opportunityId, Int16 maxRecords)
        {
            CriteriaGetList crit = new CriteriaGetList(opportunityId, maxRecords);
            // Example: GetList(id, 10) returns at most ten detail rows of that opportunity, while
            // GetList(id, 0) returns all of them.
            return DataPortal.Fetch<OpportunityProductsNameValueList>(crit);
        }
        #endregion

        #region Data Access
        /// <summary>
        /// Retrieves the products and then populates the list with them.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetProducts criteria)
        {
            // The list is read-only once loaded, so it must be unlocked before the Add calls below
            // and locked again at the end; change events are held back so no notification fires
            // for each added row.
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
            Database db = CPUtilities.CreateDatabase();
            StringBuilder cmdStr = new StringBuilder();
            // Keeps products whose date window contains today: no dates at all, only a close date
            // of today or later, only an open date of today or earlier, or both dates around
            // today. DATEDIFF counts day boundaries, so time of day is ignored; for example an
            // open date of yesterday gives -1, which passes the test of at most 0, and a close
            // date of tomorrow gives 1, which passes the test of at least 0.
            cmdStr.Append("SELECT ProductId, ProductName FROM Product WHERE ((ProductOpenDate IS NULL AND ProductCloseDate IS NULL) ");
            cmdStr.Append("OR (ProductOpenDate IS NULL AND DATEDIFF(DAY, GETDATE(), ProductCloseDate) >= 0 ) ");
            cmdStr.Append("OR (ProductCloseDate IS NULL AND DATEDIFF(DAY, GETDATE(), ProductOpenDate) <= 0 ) ");
            cmdStr.Append("OR (ProductOpenDate IS NOT NULL AND ProductCloseDate IS NOT NULL ");
            cmdStr.Append("AND DATEDIFF(DAY, GETDATE(), ProductOpenDate) <= 0 AND DATEDIFF(DAY, GETDATE(), ProductCloseDate) >= 0)) AND ");
            // Besides the date window, a product must be marked not deleted and shown on
            // opportunities to be listed.
            cmdStr.Append("DELETED = 0 And ShowOnOpp = 1 ");
            if (criteria.SearchString.Length > 0)
            {
                // The search term is bound as a parameter and wrapped in % on both sides, so it
                // matches anywhere in the name; '|' is declared the escape character, so '|%' or
                // '|_' in the term match a literal percent sign or underscore.
                cmdStr.Append(" AND upper(ProductName) like '%' + @SearchString + '%' escape '|' ");
            }
            // Sorting by name fixes the order in which pairs are added, which is the order callers
            // see.
            cmdStr.Append(" ORDER BY ProductName");
            string query = cmdStr.ToString();
            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, query))
            {
                db.AddInParameter(cmd, "@SearchString", DbType.String, criteria.SearchString);
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        // ProductId serves both as the list key and inside the Result; the
                        // two-argument Result constructor sets only product id and name, so every
                        // detail field of these items stays at its default.
                        this.Add(new NameValuePair(dr.GetGuid("ProductId"), new Result(dr.GetGuid("ProductId"), dr.GetString("ProductName"))));
                    }
                }
            }
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }
        /// <summary>
        /// Retrieves the opportunity product details and then populates the list with them.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetList criteria)
        {
            // Same unlock, fill and relock order as the product search, for the same reason.
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
            Database db = CPUtilities.CreateDatabase();
            StringBuilder cmdStr = new StringBuilder();
            // TOP takes a parameter, so the cap is bound as @MaxRecords rather than written into
            // the text; with no positive cap the plain SELECT returns every matching row.
            if (criteria.MaxRecords > 0)
            {
                cmdStr.Append("SELECT top (@MaxRecords) op.DetailId, ");
            }
            else
            {
                cmdStr.Append("SELECT op.DetailId, ");
            }
                
            cmdStr.Append("op.OpportunityId, o.FullName AS OpportunityName, op.CustomerId, c.FullName AS CustomerName, op.ProductId, p.ProductName, op.DetailDate, ");
            // WITH (NOLOCK) reads the tables without taking shared locks, so returned rows can
            // include changes not yet committed.
            cmdStr.Append(" op.Price, op.Cost, op.Discount, op.Qty, op.Capital, op.Comments FROM OpportunityDetails op WITH (NOLOCK) ");
            // Inner joins drop any detail row whose product is deleted or has no Product row, and
            // any row whose opportunity or that opportunity's customer has no matching row.
            cmdStr.Append(" INNER JOIN Product p WITH (NOLOCK) ON p.ProductId=op.ProductId and p.Deleted=cast(0 as bit)");
            cmdStr.Append(" INNER JOIN Opportunity o WITH (NOLOCK) ON op.OpportunityId = o.OpportunityId");
            cmdStr.Append(" INNER JOIN Customer c WITH (NOLOCK) ON o.CustomerId = c.CustomerId");
            // Rows come back sorted by their comments text, and this is the order the list holds
            // them in.
            cmdStr.Append(" WHERE op.OpportunityId=@OpportunityId Order By op.Comments");
            string query = cmdStr.ToString();
            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, query))
            {
                // The parameter is added only when the query text holds the @MaxRecords
                // placeholder, matching the branch that built the SELECT.
                if (criteria.MaxRecords > 0)
                {
                    db.AddInParameter(cmd, "@MaxRecords", DbType.Int32, criteria.MaxRecords);
                }
                db.AddInParameter(cmd, "@OpportunityId", DbType.Guid, criteria.OpportunityId);
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        // DetailId is the key, so each detail row is one entry even when several
                        // rows share a product; the reader columns map to the fourteen-argument
                        // Result constructor in order.
                        this.Add(new NameValuePair(dr.GetGuid("DetailId"), new Result(dr.GetGuid("DetailId"),
                            dr.GetGuid("OpportunityId"), dr.GetString("OpportunityName"),
                            dr.GetGuid("CustomerId"), dr.GetString("CustomerName"),
                            dr.GetGuid("ProductId"), dr.GetString("ProductName"),
                            dr.GetSmartDate("DetailDate"), dr.GetDecimal("Price"), dr.GetDecimal("Cost"),
                            dr.GetDecimal("Discount"), dr.GetDecimal("Qty"), dr.GetBoolean("Capital"),
dr.GetString("Comments"))));
                    }
                }
            }
            // Once locked, the list cannot be changed by callers, and change events resume.
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }
        #endregion
        
        #region Constructors
        /// <summary>
        /// Constructor
        /// </summary>
        public OpportunityProductsNameValueList() { }
        #endregion

        /// <summary>
        /// Results class allowing client code to read the data
        /// about each item in the CPNameValueList.
        /// </summary>
        [Serializable()]
        public class Result : CPReadOnlyBase<Result>
        {
            /// <summary>
            /// Returns the ID number that identifies the item in the parent class's list.
            /// </summary>
            public static readonly PropertyInfo<System.Guid> DetailProperty = RegisterProperty<System.Guid>(c => c.DetailId);
            /// <summary>
            /// Properties from DetailId to ProductName, plus Comments, read through GetProperty,
            /// which applies CSLA's read authorization checks, and have private setters used only
            /// by the constructors.
            /// </summary>
            public Guid DetailId
            {
                get { return GetProperty(DetailProperty); }
                private set { LoadProperty(DetailProperty, value); }
            }

            public static readonly PropertyInfo<System.Guid> OpportunityProperty = RegisterProperty<System.Guid>(c => c.OpportunityId);
            public Guid OpportunityId
            {
                get { return GetProperty(OpportunityProperty); }
                private set { LoadProperty(OpportunityProperty, value); }
            }

            public static readonly PropertyInfo<System.String> OpportunityNameProperty = RegisterProperty<System.String>(c => c.OpportunityName);
            public string OpportunityName
            {
                get { return GetProperty(OpportunityNameProperty); }
                private set { LoadProperty(OpportunityNameProperty, value); }
            }

            public static readonly PropertyInfo<System.Guid> CustomerProperty = RegisterProperty<System.Guid>(c => c.CustomerId);
            public Guid CustomerId
            {
                get { return GetProperty(CustomerProperty); }
                private set { LoadProperty(CustomerProperty, value); }
            }

            public static readonly PropertyInfo<System.String> CustomerNameProperty = RegisterProperty<System.String>(c => c.CustomerName);
            public string CustomerName
            {
                get { return GetProperty(CustomerNameProperty); }
                private set { LoadProperty(CustomerNameProperty, value); }
            }

            public static readonly PropertyInfo<System.Guid> ProductProperty = RegisterProperty<System.Guid>(c => c.ProductId);
            public Guid ProductId
            {
                get { return GetProperty(ProductProperty); }
                private set { LoadProperty(ProductProperty, value); }
            }

            public static readonly PropertyInfo<System.String> ProductNameProperty = RegisterProperty<System.String>(c => c.ProductName);
            public string ProductName
            {
                get { return GetProperty(ProductNameProperty); }
                private set { LoadProperty(ProductNameProperty, value); }
            }
            /// <summary>
            /// From DetailDate to Capital, properties read through ReadProperty, which skips those
            /// authorization checks, and have public setters.
            /// </summary>
            public static readonly PropertyInfo<SmartDate> DetailDateProperty = RegisterProperty<SmartDate>(c => c.DetailDate);
            public SmartDate DetailDate
            {
                // SmartDate comes from the reader's GetSmartDate, so a database null can be held
                // without an exception.
                get { return ReadProperty(DetailDateProperty); }
                set { LoadProperty(DetailDateProperty, value); }
            }

            public static readonly PropertyInfo<decimal> PriceProperty = RegisterProperty<decimal>(c => c.Price);
            public decimal Price
            {
                get { return ReadProperty(PriceProperty); }
                set { LoadProperty(PriceProperty, value); }
            }

            public static readonly PropertyInfo<decimal> CostProperty = RegisterProperty<decimal>(c => c.Cost);
            public decimal Cost
            {
                get { return ReadProperty(CostProperty); }
                set { LoadProperty(CostProperty, value); }
            }

            public static readonly PropertyInfo<decimal> DiscountProperty = RegisterProperty<decimal>(c => c.Discount);
            public decimal Discount
            {
                get { return ReadProperty(DiscountProperty); }
                set { LoadProperty(DiscountProperty, value); }
            }

            public static readonly PropertyInfo<decimal> QtyProperty = RegisterProperty<decimal>(c => c.Qty);
            public decimal Qty
            {
                get { return ReadProperty(QtyProperty); }
                set { LoadProperty(QtyProperty, value); }
            }

            public static readonly PropertyInfo<Boolean> CapitalProperty = RegisterProperty<Boolean>(c => c.Capital);
            public bool Capital
            {
                get { return ReadProperty(CapitalProperty); }
                set { LoadProperty(CapitalProperty, value); }
            }

            public static readonly PropertyInfo<System.String> CommentsProperty = RegisterProperty<System.String>(c => c.Comments);
            public string Comments
            {
                get { return GetProperty(CommentsProperty); }
                private set { LoadProperty(CommentsProperty, value); }
            }

            public Result() { }
            /// <summary>
            /// Used only by the product search, where DetailId, the opportunity and customer
            /// fields, the amounts and Comments are never set.
            /// </summary>
            public Result(Guid productId, string productName)
            {
                ProductId = productId;
                ProductName = productName;
            }

            /// <summary>
            /// Used by the opportunity detail fetch; each argument is loaded straight into its
            /// registered property without any checks.
            /// </summary>
            public Result(System.Guid detailId, System.Guid opportunityId, System.String opportunityName, System.Guid customerId, System.String customerName, System.Guid productId, System.String productName, SmartDate detailDate, decimal price, decimal cost, decimal discount, decimal qty, bool capital, System.String comments)
            {
                DetailId = detailId;
                OpportunityId = opportunityId;
                OpportunityName = opportunityName;
                CustomerId = customerId;
                CustomerName = customerName;
                ProductId = productId;
                ProductName = productName;
                DetailDate = detailDate;
                Price = price;
                Cost = cost;
                Discount = discount;
                Qty = qty;
                Capital = capital;
                Comments = comments;
            }
        }
    }
}
