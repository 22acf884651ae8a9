/*
 * Builds utilization exception query strings: populate queries from explicit settings or from a
 * CriteriaImpact, and a read query for a resource manager.
 */
using System;

using Albezo.BusinessServices.ResourceScheduling;

namespace Albezo.BusinessServices.Repositories.WorkforcePlanning
{
    public interface IUtilizationExceptionQueryProvider
    {
        /// <summary>
        /// Resources are passed as a params array, so callers may list criteria members directly or
        /// pass none.
        /// </summary>
        string GetPopulateUtilizationExceptionsQuery(Guid resourceManagerId, DemandType demandType, decimal capacityThreshold, bool includeSysNonWorkingDays, params CriteriaMember[] resources);

        string GetPopulateUtilizationExceptionsQuery(CriteriaImpact criteriaImpact);

        /// <summary>
        /// managedResourceId defaults to Guid.Empty and includeDetails to false when omitted.
        /// </summary>
        string GetUtilizationExceptionsQuery(Guid resourceManagerId, string language, bool itd, Guid managedResourceId = default, bool includeDetails = false);
    }
}
