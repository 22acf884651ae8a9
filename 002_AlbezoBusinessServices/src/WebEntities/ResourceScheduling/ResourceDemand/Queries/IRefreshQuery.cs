/*
 * Returns a refresh query as a string and takes no inputs.
 */
namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.ResourceDemand.Queries
{
    public interface IRefreshQuery
    {
        string GetRefreshQuery();
    }
}
