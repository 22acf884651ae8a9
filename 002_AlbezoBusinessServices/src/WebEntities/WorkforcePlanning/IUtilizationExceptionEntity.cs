/*
 * Asynchronous utilization exception queries under a concrete ExecutionContext, each with an
 * optional resource Guid. They return exceptions with optional details, impacted resources and
 * exceptions by priority, and a daily capacity that may be null.
 * ProcessExpiredUtilizationExceptionsAsync takes no context at all.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Albezo.CommonServices.Framework;

namespace Albezo.BusinessServices.WebEntities.WorkforcePlanning
{
    public interface IUtilizationExceptionEntity
    {
        Task<IEnumerable<UtilizationException>> GetAsync(
            ExecutionContext executionContext,
            Guid managedResourceId = default,
            bool includeDetails = false);

        Task<IEnumerable<UtilizationExceptionResource>> GetImpactedResourcesByPriorityAsync(
            ExecutionContext executionContext,
            Guid managedResourceId = default);

        System.Threading.Tasks.Task ProcessExpiredUtilizationExceptionsAsync();

        Task<IEnumerable<UtilizationExceptions>> GetExceptionsByPriorityAsync(
            ExecutionContext executionContext,
            Guid managedResourceId = default);

        Task<decimal?> GetResourceDailyCapacity(
            ExecutionContext executionContext,
            Guid resourceId = default);
    }
}
