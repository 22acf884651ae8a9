/*
 * Builds the AND clauses that narrow an invoice query. GetFilterSql reads five values from the
 * inherited Filters under the keys BillingOffice, Status, Invoice, Customer and Contract. It hands
 * each value and its clause to the inherited GetFilter and joins the results into one block.
 * GetEntityRelatedQuery separately picks one clause that limits invoices to a customer or a
 * contract.
 */
using System;

using Albezo.BusinessServices.Invoice;
using Albezo.BusinessServices.Repositories.EntityFilter;
using Albezo.CommonServices.Extensions;

namespace Albezo.BusinessServices.Repositories.Invoice
{
    public class InvoiceFilter : EntityFilter.EntityFilter, IInvoiceFilter, IEntityFilter
    {
        /// <summary>
        /// These clauses use the aliases i, t, c and e, so the enclosing query must define those
        /// aliases. Each clause starts with AND, so the query must already have a WHERE before
        /// them.
        /// </summary>
        private const string BillingOfficeFilter = @" AND i.BillingOfficeId IN @BillingOffice ";
        private const string StatusFilter = @" AND t.Status IN @Status ";
        /// <summary>
        /// ESCAPE '|' means that a | in the bound value makes the % or _ after it match literally
        /// instead of acting as a wildcard.
        /// </summary>
        private const string InvoiceNumberFilter = @" AND t.InvoiceNumber LIKE @invoiceNumber ESCAPE '|'";
        private const string CustomerFilter = @" AND c.Name LIKE @customer ESCAPE '|'";
        private const string ContractFilter = @" AND e.Name LIKE @contract ESCAPE '|'";

        private const string CustomerWhere = "AND i.CustomerId = @EntityId ";
        private const string ContractWhere = "AND i.EngagementId = @EntityId ";

        public override string GetFilterSql()
        {
            Guid[] billingOfficeIds = this.Filters.Get<Guid[]>("BillingOffice");
            string[] statusIds = this.Filters.Get<string[]>("Status");
            string invoiceNumber = this.Filters.Get<string>("Invoice");
            string customer = this.Filters.Get<string>("Customer");
            string contract = this.Filters.Get<string>("Contract");

            return $@"
                {this.GetFilter<Guid>(billingOfficeIds, BillingOfficeFilter)}
                {this.GetFilter<string>(statusIds, StatusFilter)}
                {this.GetFilter(invoiceNumber, InvoiceNumberFilter)}
                {this.GetFilter(customer, CustomerFilter)}
                {this.GetFilter(contract, ContractFilter)}
            ";
        }

        public string GetEntityRelatedQuery()
        {
            string entityRelated = string.Empty;

            if (EntityType.HasValue)
            {
                if (EntityId.HasValue)
                {
                    switch (EntityType)
                    {
                        case InvoiceEntities.Customer:
                            {
                                entityRelated = CustomerWhere;
                                break;
                            }

                        case InvoiceEntities.Contract:
                            {
                                entityRelated = ContractWhere;
                                break;
                            }
                    }
                }
            }
            return entityRelated;
        }

        public Guid? EntityId { get; set; }

        public InvoiceEntities? EntityType { get; set; }
    }
}
