/*
 * Builds the extra WHERE conditions for customer retrieval: five values are read from Filters, and
 * each is passed to GetFilter with a constant SQL fragment that refers to the value through a
 * parameter.
 */
using System;
using Albezo.BusinessServices.Repositories.EntityFilter;
using Albezo.CommonServices.Extensions;

namespace Albezo.BusinessServices.Repositories.Customer
{
    public class CustomerFilter : EntityFilter.EntityFilter
    {
        /// <summary>
        /// Every fragment starts with AND and uses the aliases c, am or srep, so it only fits after
        /// an existing WHERE in a query that joins those aliases; ESCAPE '|' makes the pipe the
        /// escape character of each LIKE pattern.
        /// </summary>
        private const string AccountManagerFilter = " AND am.Name LIKE @accountManager ESCAPE '|'";
        private const string CustomerAccountTypeFilter = " AND c.AccountType IN @AccountType ";
        private const string CustomerNameFilter = " AND c.Name LIKE @customer ESCAPE '|'";
        /// <summary>
        /// ISNULL keeps customers that have no alternate name: for Name 'Acme' and a NULL
        /// AlternateName, plain + would give NULL and LIKE would fail, while this gives 'Acme'
        /// followed by the separator.
        /// </summary>
        private const string CustomerNameAndAlternateNameFilter = " AND c.Name + @AlternateNameSeparator + ISNULL(c.AlternateName, '') LIKE @customer ESCAPE '|'";
        private const string CustomerSalesStatusFilter = " AND c.SalesStatus IN @SalesStatus ";
        private const string SalesRepFilter = " AND srep.Name LIKE @salesRep ESCAPE '|'";
        public override string GetFilterSql()
        {
            // The keys and element types must match what was stored in Filters: sales statuses as
            // strings and account types as GUIDs.
            var salesStatuses = Filters.Get<string[]>("SalesStatus");
            var accountTypeIds = Filters.Get<Guid[]>("AccountType");
            var customer = Filters.Get<String>("Customer");
            var accountManager = Filters.Get<String>("AccountManager");
            var salesRep = Filters.Get<String>("SalesRep");

            return $@"
                {GetFilter(salesStatuses, CustomerSalesStatusFilter)}
                {GetFilter(accountTypeIds, CustomerAccountTypeFilter)}              
                {GetFilter(customer, IncludeAlternateName ? CustomerNameAndAlternateNameFilter : CustomerNameFilter)}
                {GetFilter(accountManager, AccountManagerFilter)}
                {GetFilter(salesRep, SalesRepFilter)}    
            ";
        }
    }
}
