/*
 * Declares customer query builders returning strings: one fixed query for an opportunity profile
 * and one shaped by an entity filter.
 */
namespace Albezo.BusinessServices.Repositories.Customer
{
    using Albezo.BusinessServices.Repositories.EntityFilter;

    public interface ICustomerQueryProvider
    {
        string GetRetrievalCustomerForOpportunityProfile();
        
        string GetRetrievalCustomersQuery(IEntityFilter filter);
    }
}
