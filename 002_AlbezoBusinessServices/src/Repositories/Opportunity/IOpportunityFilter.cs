/*
 * Extends the entity filter with an optional entity identifier and opportunity filter entity type,
 * plus a method returning an entity-related query string, matching the shape of IInvoiceFilter.
 */
using Albezo.BusinessServices.Repositories.NameValueLists;
namespace Albezo.BusinessServices.Repositories.Opportunity
{
    using System;

    using Albezo.BusinessServices.Opportunity;
    using Albezo.BusinessServices.Repositories.EntityFilter;

    public interface IOpportunityFilter : IEntityFilter
    {
        Guid? EntityId { get; set; }

        OpportunityFilterEntityType? EntityType { get; set; }

        string GetEntityRelatedQuery();
    }
}
