/*
 * Creates, reads and expires utilization exceptions; the two CreateAsync overloads match the query
 * provider's two populate queries.
 */
using Albezo.BusinessServices.ResourceScheduling;
using Albezo.BusinessServices.WebEntities.WorkforcePlanning;
using Albezo.CommonServices.Framework;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Albezo.BusinessServices.Repositories.WorkforcePlanning
{
    public interface IUtilizationExceptionRepository
    {
        System.Threading.Tasks.Task CreateAsync(Guid resourceManagerId, DemandType demandType, decimal capacityThreshold, bool includeSysNonWorkingDays, params CriteriaMember[] resources);

        System.Threading.Tasks.Task CreateAsync(CriteriaImpact criteriaImpact);

        /// <summary>
        /// Optional arguments: managedResourceId defaults to Guid.Empty, predicate to null and
        /// includeDetails to false; the predicate is a function over each UtilizationException.
        /// </summary>
        Task<IEnumerable<UtilizationException>> GetAsync(Guid resourceManagerId, string language, bool itd, Guid managedResourceId = default, Func<UtilizationException, bool> predicate = null,bool includeDetails =false);

        /// <summary>
        /// Returns an int count of work as a task.
        /// </summary>
        Task<int> ProcessExpiredUtilizationExceptionsAsync();
    }
}
