/*
 * Extends the entity filter with an optional entity identifier and invoice entity type, plus a
 * method that returns an entity-related query string.
 */
namespace Albezo.BusinessServices.Repositories.Invoice
{
    using System;

    using Albezo.BusinessServices.Invoice;
    using Albezo.BusinessServices.Repositories.EntityFilter;

    public interface IInvoiceFilter : IEntityFilter
    {
        Guid? EntityId { get; set; }

        InvoiceEntities? EntityType { get; set; }

        string GetEntityRelatedQuery();
    }
}
