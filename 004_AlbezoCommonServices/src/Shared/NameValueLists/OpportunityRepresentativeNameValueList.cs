/*
 * Builds a list of resources that can serve as opportunity representatives, keyed by ResourceID
 * with the resource name as the value. A resource qualifies when it, or a role it holds, has one
 * of four feature codes, it is not deleted, and its ResourceType is E or N. Optional filters
 * narrow the list by customer access, billing office access and name prefix. BuildSQL assembles
 * the SQL text and AddParameters binds the parameters that text references, using the same three
 * conditions, so the two methods must change together. DataPortal_Fetch calls them in that order
 * and loads the rows.
 */
using System;
using System.Text;
using System.Data;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Logging;
using Microsoft.Practices.EnterpriseLibrary.Logging;
using Albezo.WebApi.Models;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.Common;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    [Serializable()]
    public class OpportunityRepresentativeNameValueList : CPNameValueListBase<Guid, string>
    {
        #region Factory Methods
        /// <summary>
        /// Guid.Empty for customerId or billingOfficeId, and an empty searchString, each drop that
        /// filter. searchString must not be null, because its Length is read.
        /// </summary>
        public static OpportunityRepresentativeNameValueList GetList(Guid customerId, Guid billingOfficeId, string searchString, int maxRecords)
        {
            CriteriaGetRepresentatives criteria = new CriteriaGetRepresentatives(customerId, billingOfficeId, searchString, maxRecords);
            return DataPortal.Fetch<OpportunityRepresentativeNameValueList>(criteria);
        }

        #endregion

        #region Data Access

        #region queries added for opportunity representative list

        /// <summary>
        /// Returns SQL of the form: a CTE, then SELECT TOP n * FROM (direct branch UNION role
        /// branch) result ORDER BY Name. UNION removes duplicate rows, so a resource that qualifies
        /// both directly and through a role appears once.
        /// </summary>
        private StringBuilder BuildSQL(CriteriaGetRepresentatives criteria)
        {
            StringBuilder sb = new StringBuilder();
            //First build the island of relevent resources
            sb.Append("WITH CTE(EntityId) ");
            // The CTE puts resource IDs and role IDs in a single EntityId column. The first branch
            // below joins it on ResourceId, and the second joins it on RoleId.
            sb.Append("     AS (SELECT RF1.ResourceId AS EntityId ");
            sb.Append("         FROM   ResourceFeature RF1 WITH (NOLOCK) ");
            sb.Append("         WHERE  (RF1.FeatureCode = 'MOP' ");
            sb.Append("                  OR RF1.FeatureCode = 'COP' ");
            sb.Append("                  OR RF1.FeatureCode = 'MAO' ");
            sb.Append("                  OR RF1.FeatureCode = 'MDO') ");
            sb.Append("         UNION  ");
            sb.Append("         SELECT RF1.RoleId AS EntityId ");
            sb.Append("         FROM   RoleFeature RF1 WITH (NOLOCK) ");
            sb.Append("         WHERE  (RF1.FeatureCode = 'MOP' ");
            sb.Append("                  OR RF1.FeatureCode = 'COP' ");
            sb.Append("                  OR RF1.FeatureCode = 'MAO' ");
            sb.Append("                  OR RF1.FeatureCode = 'MDO')) ");

            //start by building a query based on resources directly granted the features
            sb.AppendFormat("SELECT TOP {0} * FROM (SELECT R1.ResourceID, ", criteria.MaxRecords);
            // MaxRecords is formatted into TOP as an integer literal. Unlike the other lists, no
            // extra row is fetched, so MaxRecords 10 returns at most 10 names and 0 returns none.
            sb.Append("       R1.Name AS Name ");
            sb.Append("FROM   Resources R1 WITH (NOLOCK) ");
            sb.Append("       INNER JOIN CTE RF1 WITH (NOLOCK) ");
            sb.Append("         ON R1.ResourceId = RF1.EntityId ");
            // With a customer set, CROSS APPLY drops resources for which the function returns no
            // row, and the WHERE below keeps only rows marked Accessible. The alias f appears
            // again in the second branch, which works because each SELECT in a UNION has its own
            // scope.
            if (!criteria.CustomerId.Equals(Guid.Empty))
            {
                sb.Append(" CROSS APPLY FT_AccessCheckResourceToCustomer(R1.ResourceId,@CustomerId1 ) f ");
            }
            sb.Append("WHERE  R1.Deleted = 0x0 ");
            if (!criteria.CustomerId.Equals(Guid.Empty))
            {
                sb.Append(" AND  f.Accessible = 0x1 ");
            }
            sb.Append("       AND R1.ResourceType IN ('E','N') ");
            // Prefix match: searchString 'Jo' gives R1.Name like 'Jo' + '%'. There is no ESCAPE
            // clause, so wildcard characters inside searchString stay active.
            sb.Append(criteria.SearchString.Length > 0 ? " AND R1.Name like @sSearch1 + '%'" : String.Empty);
            if (!criteria.BillingOfficeId.Equals(Guid.Empty))
            {
                // Checks billing office access for each resource, using the same function the
                // opportunity lists call.
                sb.Append(" AND dbo.F_AccessCheckBillingOffice(R1.ResourceId, @BillingOfficeId1, 0) = 0x1 ");
            }
            // The second branch mirrors the first but finds resources through ResourceRole. It
            // uses its own numbered parameters, so each placeholder is bound separately.
            sb.Append(" UNION ");//union with the same query for roles
            sb.Append("SELECT R2.ResourceId, ");
            sb.Append("       R2.Name AS Name ");
            sb.Append("FROM   Resources R2 WITH (NOLOCK) ");
            sb.Append("       INNER JOIN ResourceRole RR2 WITH (NOLOCK) ");
            sb.Append("         ON R2.ResourceId = RR2.ResourceId ");
            sb.Append("       INNER JOIN CTE RF2 WITH (NOLOCK) ");
            sb.Append("         ON RR2.RoleId = RF2.EntityId ");
            if (!criteria.CustomerId.Equals(Guid.Empty))
            {
                sb.Append(" CROSS APPLY FT_AccessCheckResourceToCustomer(R2.ResourceId,@CustomerId2 ) f ");
            }
            sb.Append("WHERE  R2.Deleted = 0x0 ");
            if (!criteria.CustomerId.Equals(Guid.Empty))
            {
                sb.Append(" AND  f.Accessible = 0x1 ");
            }
            sb.Append("       AND R2.ResourceType IN ('E','N') ");
            sb.Append(criteria.SearchString.Length > 0 ? " AND R2.Name like @sSearch2 + '%'" : String.Empty);
            if (!criteria.BillingOfficeId.Equals(Guid.Empty))
            {
                sb.Append(" AND dbo.F_AccessCheckBillingOffice(R2.ResourceId, @BillingOfficeId2, 0) = 0x1 ");
            }
            // The ORDER BY on the outer SELECT also decides which rows TOP keeps: the
            // alphabetically first names.
            sb.Append(")  result Order by Name");
            return sb;
        }

        /// <summary>
        /// Binds parameters under the same conditions BuildSQL used to emit them. If the conditions
        /// differ, a referenced variable is left undeclared, which SQL Server rejects, or a
        /// parameter is bound that the text never uses. Parameters are matched by name, so the
        /// order of the calls does not matter.
        /// </summary>
        private void AddParameters(SqlDatabase db, DbCommand cw, CriteriaGetRepresentatives criteria)
        {
            if (criteria.SearchString.Length > 0)
            {
                db.AddInParameter(cw, "@sSearch1", DbType.String, criteria.SearchString);
            }
            if (!criteria.CustomerId.Equals(Guid.Empty))
            {
                db.AddInParameter(cw, "@CustomerId1", DbType.Guid,criteria.CustomerId);
            }
            if (!criteria.BillingOfficeId.Equals(Guid.Empty))
            {
                db.AddInParameter(cw, "@BillingOfficeId1", DbType.Guid, criteria.BillingOfficeId);
            }
            if (criteria.SearchString.Length > 0)
            {
                db.AddInParameter(cw, "@sSearch2", DbType.String, criteria.SearchString);
            }
            if (!criteria.CustomerId.Equals(Guid.Empty))
            {
                db.AddInParameter(cw, "@CustomerId2", DbType.Guid, criteria.CustomerId);
            }
            if (!criteria.BillingOfficeId.Equals(Guid.Empty))
            {
                db.AddInParameter(cw, "@BillingOfficeId2", DbType.Guid, criteria.BillingOfficeId);
            }
        }
        /// <summary>
        /// Called on the Data Portal to retrieve the representative list
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetRepresentatives criteria)
        {
            // The list is writable and silent only while rows are added; both settings are
            // restored once the reader is closed.
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
            var db = CPUtilities.CreateDatabase();
            // BuildSQL runs before AddParameters, and both read the same criteria, so their
            // conditions agree for this call.
            using (DbCommand cw = CPUtilities.GetSqlStringCommand(db, this.BuildSQL(criteria).ToString()))
            {
                this.AddParameters(db, cw, criteria);
                using (var dr = new CPSafeDataReader(db.ExecuteReader(cw)))
                {
                    while (dr.Read())
                    {
                        // Each row becomes a pair of ResourceID and Name. A UNION takes its column
                        // names from its first SELECT, so the column is read as ResourceID.
                        this.Add(new NameValuePair(dr.GetGuid("ResourceID"), dr.GetString("Name")));
                    }
                }
            }

            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }
        #endregion
        #endregion
        #region Criteria

        /// <summary>
        /// Carries the customer, billing office, search text and row limit across the data portal;
        /// Guid.Empty and an empty string mean no filter.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetRepresentatives : CPCriteriaBase<CriteriaGetRepresentatives>
        {
            #region Properties

            public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);
            internal Guid CustomerId
            {
                get { return ReadProperty(CustomerIdProperty); }
                set { LoadProperty(CustomerIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> BillingOfficeIdProperty = RegisterProperty<Guid>(c => c.BillingOfficeId);
            internal Guid BillingOfficeId
            {
                get { return ReadProperty(BillingOfficeIdProperty); }
                set { LoadProperty(BillingOfficeIdProperty, value); }
            }

            public static readonly PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            internal string SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }

            public static readonly PropertyInfo<int> MaxRecordsProperty = RegisterProperty<int>(c => c.MaxRecords);
            internal int MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }

            #endregion

            #region Factory Methods
            internal CriteriaGetRepresentatives() { }

            internal CriteriaGetRepresentatives(Guid customerId, Guid billingOfficeId, string searchString, int maxRecords)
            {
                this.CustomerId = customerId;
                this.BillingOfficeId = billingOfficeId;
                this.SearchString = searchString;
                this.MaxRecords = maxRecords;
            }
            #endregion
        }
        #endregion
    }
}
