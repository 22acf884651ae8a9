/*
 * Reads demand changes as CriteriaImpacts and deletes by execution marker, in the same shape as
 * the criteria impact monitor.
 */
using System.Threading.Tasks;

namespace Albezo.BusinessServices.Repositories.WorkforcePlanning
{
    public interface IDemandChangeMonitorRepository
    {
        Task<CriteriaImpacts> GetDemandChangesAsync();

        System.Threading.Tasks.Task DeleteAsync(int executionMarker);
    }
}
