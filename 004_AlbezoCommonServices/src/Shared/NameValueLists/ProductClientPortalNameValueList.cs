/*
 * Loads a read-only list of the products available for one engagement and request type, keyed by
 * product id, with a ProductsClientPortalResult as each value. The static factory passes a
 * criteria object to the CSLA data portal, which runs the DataPortal_Fetch overload whose
 * parameter type matches that criteria. Each fetch queries the table function FT_GetAvailProduct
 * for the current date and adds one pair per row. The guest variant keeps only products flagged
 * AvailToGuest and sorts by SLA before name.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Text;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using Csla.Serialization.Mobile;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    [Serializable()]
    public class ProductClientPortalNameValueList : CPNameValueListBase<Guid, ProductClientPortalNameValueList.ProductsClientPortalResult>
    {

        /// <summary>
        /// Carries the engagement id and request type to the DataPortal_Fetch overload that returns
        /// every available product, sorted by name only.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetProducts : CPCriteriaBase<CriteriaGetProducts>
        {
            /// <summary>
            /// Registering the values as CSLA properties lets them be serialized with the criteria
            /// when it crosses the data portal.
            /// </summary>
            public static readonly PropertyInfo<Guid> EngagementIdProperty =
                RegisterProperty<Guid>(c => c.EngagementId);
            internal Guid EngagementId
            {
                get { return ReadProperty(EngagementIdProperty); }
                set { LoadProperty(EngagementIdProperty, value); }
            }

            public static readonly PropertyInfo<string> RequestTypeProperty =
                RegisterProperty<string>(c => c.RequestType);
            internal string RequestType
            {
                get { return ReadProperty(RequestTypeProperty); }
                set { LoadProperty(RequestTypeProperty, value); }
            }

            /// <summary>
            /// Lets the CSLA serializer create an empty instance and then load the property values.
            /// </summary>
            internal CriteriaGetProducts() { }
            internal CriteriaGetProducts(Guid engagementId, string requestType)
            {
                this.EngagementId = engagementId;
                this.RequestType = requestType;
            }
        }

        /// <summary>
        /// Product Name Value List by Engagement Id.
        /// </summary>
        public static ProductClientPortalNameValueList GetClientPortalProducts(Guid engagementId, string requestType)
        {
            // Builds the guest criteria, so CSLA runs the fetch that filters on AvailToGuest; the
            // list returned is already read-only.
            return Csla.DataPortal.Fetch<ProductClientPortalNameValueList>(new CriteriaGetClientPortalProducts(engagementId, requestType));
        }
        /// <summary>
        /// Fills the list with each available product for the engagement and request type, in
        /// product-name order.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetProducts criteria)
        {
            // Change events are off during loading so adds raise no per-item notifications, and
            // the list is unlocked because a read-only list rejects Add.
            this.RaiseListChangedEvents = false;
            this.IsReadOnly             = false;

            SqlDatabase database = CPUtilities.CreateDatabase();

            StringBuilder sql = new StringBuilder();
            sql.Append(" SELECT ");
            sql.Append("	p.ProductID ");
            sql.Append("	, p.ProductName ");
            // A null billing type is returned as 1, so after ToString below it reads "1".
            sql.Append("	, isNull(p.BillingType, 1) 'BillingType' ");
            sql.Append("	, p.SLARequired ");
            sql.Append("	, p.TrackSLA ");
            sql.Append("	, p.SLA ");
            // The test uses the raw column, not the isNull result: type -1 gets an empty
            // description, and a null type goes to the subquery, whose WHERE matches no row
            // because a comparison with NULL is never true.
            sql.Append("	,	CASE WHEN p.billingtype = -1 THEN '' ");
            sql.Append("			ELSE (SELECT [DESCRIPTION] FROM RequestBillingType WITH (NOLOCK) WHERE Requestbillingtype = p.billingtype) ");
            sql.Append("		END 'BillingDescription' ");
            // Getdate passes the server's current time, so availability is judged when the query
            // runs.
            sql.Append(" FROM	dbo.FT_GetAvailProduct(@EngagementId, @RequestType, Getdate()) p ORDER BY p.ProductName");


            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(database, sql.ToString()))
            {
                // Both values are bound as typed parameters, not spliced into the SQL text.
                database.AddInParameter(dbCommand, "@EngagementId", DbType.Guid, criteria.EngagementId);
                database.AddInParameter(dbCommand, "@RequestType", DbType.String, criteria.RequestType);

                using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(dbCommand)))
                {
                    while (dr.Read())
                    {
                        // The product id is both the key of the pair and a field of the value;
                        // numeric BillingType and SLA become strings, e.g. 2 becomes "2".
                        this.Add(new NameValuePair(dr.GetGuid("ProductId"), new ProductsClientPortalResult(dr.GetGuid("ProductId"), dr.GetString("ProductName") , dr.GetValue("BillingType").ToString(), dr.GetBoolean("SLARequired"), dr.GetBoolean("TrackSLA"), dr.GetValue("SLA").ToString(), dr.GetString("BillingDescription"))));
                    }
                }
            }
            // Relocks the list and restores change events once every row has been added.
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        #region Data Access - Guest Client Access
        /// <summary>
        /// Same values as CriteriaGetProducts; being a separate type is what makes CSLA choose the
        /// guest fetch below.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetClientPortalProducts : CPCriteriaBase<CriteriaGetClientPortalProducts>
        {
            public static readonly PropertyInfo<Guid> EngagementIdProperty =
                RegisterProperty<Guid>(c => c.EngagementId);
            internal Guid EngagementId
            {
                get { return ReadProperty(EngagementIdProperty); }
                set { LoadProperty(EngagementIdProperty, value); }
            }

            public static readonly PropertyInfo<string> RequestTypeProperty =
                RegisterProperty<string>(c => c.RequestType);
            internal string RequestType
            {
                get { return ReadProperty(RequestTypeProperty); }
                set { LoadProperty(RequestTypeProperty, value); }
            }

            internal CriteriaGetClientPortalProducts() { }
            internal CriteriaGetClientPortalProducts(Guid engagementId, string requestType)
            {
                this.EngagementId = engagementId;
                this.RequestType = requestType;
            }
        }
        /// <summary>
        /// Same query and row mapping as the first fetch, narrowed to products open to guest
        /// clients.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetClientPortalProducts criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            SqlDatabase database = CPUtilities.CreateDatabase();

            StringBuilder sql = new StringBuilder();
            sql.Append(" SELECT ");
            sql.Append("	p.ProductID ");
            sql.Append("	, p.ProductName ");
            sql.Append("	, isNull(p.BillingType, 1) 'BillingType' ");
            sql.Append("	, p.SLARequired ");
            sql.Append("	, p.TrackSLA ");
            sql.Append("	, p.SLA ");
            sql.Append("	,	CASE WHEN p.billingtype = -1 THEN '' ");
            sql.Append("			ELSE (SELECT [DESCRIPTION] FROM RequestBillingType WITH (NOLOCK) WHERE Requestbillingtype = p.billingtype) ");
            sql.Append("		END 'BillingDescription' ");
            sql.Append(" FROM	dbo.FT_GetAvailProduct(@EngagementId, @RequestType, Getdate()) p");
            // The inner join drops any available product whose Product row lacks AvailToGuest = 1.
            sql.Append(" INNER JOIN Product pr WITH (NOLOCK) ON p.ProductId=pr.ProductId AND pr.AvailToGuest = 1 ");
            // Sorting uses the SQL type of SLA, before it is turned into a string, and ties fall
            // back to product name.
            sql.Append(" ORDER BY p.SLA desc, p.ProductName");

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(database, sql.ToString()))
            {
                database.AddInParameter(dbCommand, "@EngagementId", DbType.Guid, criteria.EngagementId);
                database.AddInParameter(dbCommand, "@RequestType", DbType.String, criteria.RequestType);

                using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(dbCommand)))
                {
                    while (dr.Read())
                    {
                        this.Add(new NameValuePair(dr.GetGuid("ProductId"), new ProductsClientPortalResult(dr.GetGuid("ProductId"), dr.GetString("ProductName"), dr.GetValue("BillingType").ToString(), dr.GetBoolean("SLARequired"), dr.GetBoolean("TrackSLA"), dr.GetValue("SLA").ToString(), dr.GetString("BillingDescription"))));
                    }
                }
            }
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }
        #endregion

        /// <summary>
        /// Holds one product's row as public fields; it is serializable so it can travel with the
        /// list through the data portal.
        /// </summary>
        [Serializable()]
        public class ProductsClientPortalResult
        {
            /// <summary>
            /// These defaults are replaced by the constructor, which sets every field.
            /// </summary>
            public Guid ProductId = Guid.Empty;
            public string ProductName;
            public string BillingType;
            public bool SLARequired = false;
            public bool TrackSLA = false;
            public string SLA;
            public string BillingDescription;

            public ProductsClientPortalResult(Guid productId, string productName
                , string BillingType, bool SLARequired, bool TrackSLA, string SLA
                , string BillingDescription)
            {
                this.ProductId = productId;
                this.ProductName = productName;
                this.BillingType = BillingType;
                this.SLARequired = SLARequired;
                this.TrackSLA = TrackSLA;
                this.SLA = SLA;
                this.BillingDescription = BillingDescription;

            }

        }

    }
}
