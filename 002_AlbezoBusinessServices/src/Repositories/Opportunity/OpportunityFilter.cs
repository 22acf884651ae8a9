/*
 * Builds SQL text fragments that narrow an opportunity search. GetFilterSql passes the status,
 * excluded status, name, customer, contact and sales representative values with their AND clauses
 * to the inherited GetFilter, and GetEntityRelatedQuery restricts results to one customer or one
 * request. The fragments use the aliases op, c, co and sal and named parameters, so they fit only
 * a query that defines those aliases, such as the one OpportunityQueryProvider builds, and the
 * values must be bound under the same parameter names.
 */
using Albezo.BusinessServices.Repositories.NameValueLists;
namespace Albezo.BusinessServices.Repositories.Opportunity
{
    using System;
    using Albezo.BusinessServices.Opportunity;
    using Albezo.BusinessServices.Repositories.EntityFilter;
    using Albezo.CommonServices.Extensions;

    public class OpportunityFilter : EntityFilter, IOpportunityFilter
    {
        private const string IncludeStatusFilter = " AND op.Status IN @Status ";
        private const string ExcludeStatusFilter = " AND op.Status NOT IN @ExcludeStatus ";

        // ESCAPE '|' is needed here to support SQL Server search '%', '[', or '_' Characters
        private const string OpportunityNameFilter = " AND op.Name LIKE @opportunity ESCAPE '|'";
        /// <summary>
        /// Joins the name, the separator and the alternate name into one string so a single pattern
        /// can match either name; ISNULL turns a missing alternate name into an empty string so the
        /// joined value does not become null.
        /// </summary>
        private const string OpportunityNameAndAlternateNameFilter = " AND op.Name + @AlternateNameSeparator + ISNULL(op.AlternateName, '') LIKE @opportunity ESCAPE '|'";

        private const string CustomerFilter = " AND c.Name LIKE @customer ESCAPE '|'";
        private const string PrimaryContactFilter = " AND co.Name LIKE @primaryContact ESCAPE '|'";
        private const string SalesRepFilter = " AND sal.Name LIKE @salesRep ESCAPE '|'";

        private const string JoinOpportunityToRequest = @"
INNER JOIN RequestEntity re1 WITH (NOLOCK) 
    ON re1.RequestId = @EntityId
        AND re1.EntityId = op.OpportunityId
        AND re1.RequestEntityType = 'O'
        AND re1.Action = 'C'";
        /// <summary>
        /// The leading AND lets this follow the ON condition of the last INNER JOIN before WHERE in
        /// the query provider's insert, where it filters rows just as a WHERE clause would; this
        /// relies on that join staying an INNER JOIN.
        /// </summary>
        private const string WhereForCustomerId = "AND op.CustomerId = @EntityId ";

        public override string GetFilterSql()
        {
            var status = Filters.Get<Guid[]>("Status");
            var excludedStatus = Filters.Get<Guid[]>("ExcludedStatus");
            var opportunity = Filters.Get<string>("Opportunity");
            var customer = Filters.Get<string>("Customer");
            var primaryContact = Filters.Get<string>("PrimaryContact");
            var salesRep = Filters.Get<string>("SalesRep");

            return $@"
                {GetFilter(status, IncludeStatusFilter)}
                {GetFilter(excludedStatus, ExcludeStatusFilter)}
                {GetFilter(opportunity, IncludeAlternateName ? OpportunityNameAndAlternateNameFilter : OpportunityNameFilter)}
                {GetFilter(customer, CustomerFilter)}
                {GetFilter(primaryContact, PrimaryContactFilter)}
                {GetFilter(salesRep, SalesRepFilter)}
            ";
        }

        /// <summary>
        /// Returns an empty string unless both EntityType and EntityId are set; for example,
        /// Requests with an id gives the RequestEntity join, while a type other than Customer or
        /// Requests also gives an empty string.
        /// </summary>
        public string GetEntityRelatedQuery()
        {
            var filterSql = string.Empty;

            if(EntityType != null && EntityId != null)
            {
                switch (EntityType)
                {
                    case OpportunityFilterEntityType.Customer:
                        filterSql = WhereForCustomerId;
                        break;
                    case OpportunityFilterEntityType.Requests:
                        filterSql = JoinOpportunityToRequest;
                        break;
                }
            }          

            return filterSql;
        }

        public Guid? EntityId { get; set; }

        public OpportunityFilterEntityType? EntityType { get; set; }
    }
}
