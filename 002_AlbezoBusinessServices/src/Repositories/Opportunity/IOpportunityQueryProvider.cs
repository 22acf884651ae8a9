/*
 * Builds the opportunities query string from an opportunity filter.
 */
namespace Albezo.BusinessServices.Repositories.Opportunity
{
    public interface IOpportunityQueryProvider
    {
        string GetOpportunitiesQuery(IOpportunityFilter opportunityFilter);
    }
}
