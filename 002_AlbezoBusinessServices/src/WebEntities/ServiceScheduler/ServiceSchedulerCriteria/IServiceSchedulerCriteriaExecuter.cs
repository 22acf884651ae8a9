/*
 * Runs service scheduler criteria for an IExecutionContext and returns no result.
 */
using Albezo.CommonServices.Framework;

namespace Albezo.BusinessServices.WebEntities.ServiceScheduler.ServiceSchedulerCriteria
{
    public interface IServiceSchedulerCriteriaExecuter
    {
        void ExecuteCriteria(IExecutionContext executionContext);
    }
}
