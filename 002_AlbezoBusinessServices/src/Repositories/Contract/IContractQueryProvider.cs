/*
 * Declares builders that return query strings: a filter-driven contract list query, plus fixed
 * queries for projected resources, request SLAs, rev rec information and split billing.
 */
namespace Albezo.BusinessServices.Repositories.Contract
{
    using Albezo.BusinessServices.Repositories.EntityFilter;

    public interface IContractQueryProvider
    {
        string GetRetrievalQueryContracts(IEntityFilter filter);

        string GetRetrievalQueryProjectedResources();

        string GetRetrievalQueryRequestSLA();

        string GetRetrievalQueryRevRecInfo();

        string GetRetrievalQuerySplitBillingInfo();
    }
}
