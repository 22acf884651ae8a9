/*
 * Reads criteria impacts, deletes by an integer execution marker and removes unmonitored
 * resources, all asynchronously.
 */
using System.Threading.Tasks;

namespace Albezo.BusinessServices.Repositories.WorkforcePlanning
{
    public interface ICriteriaImpactMonitorRepository
    {
        /// <summary>
        /// Task is written out in full because, inside this namespace, the bare name would find the
        /// Albezo.BusinessServices.Task namespace; generic Task&lt;T&gt; still resolves.
        /// </summary>
        System.Threading.Tasks.Task DeleteAsync(int executionMarker);

        Task<CriteriaImpacts> GetCriteriaImpactsAsync();

        System.Threading.Tasks.Task RemoveUnmonitoredResourcesAsync();
    }
}
