/*
 * Hands out request query text as plain strings; only the two retrieval queries are built from a
 * filter, the other three take no input.
 */
namespace Albezo.BusinessServices.Repositories.Request
{
    public interface IRequestQueryProvider
    {
        string GetRelatedContractsQuery();

        string GetRelatedTasksQuery();

        string GetRequestWorkflowStatus();

        string GetRetrievalRequestQuery(RequestFilter filter);

        string GetRetrievalRequestsQuery(IRequestFilter filter);
    }
}
