/*
 * Returns an insert query string and takes no inputs.
 */
namespace Albezo.BusinessServices.WebEntities.ServiceScheduler.ServiceSchedulerCriteria.QueryProvider
{
    public interface IServiceSchedulerQuery
    {
        string GetInsertQuery();
    }
}
