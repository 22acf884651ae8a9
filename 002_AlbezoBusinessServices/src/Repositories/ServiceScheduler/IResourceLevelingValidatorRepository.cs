/*
 * One synchronous Get that returns ServiceSchedulerItemModel items for an execution context, the
 * same shape as the common validator.
 */
using System.Collections.Generic;

using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.ServiceScheduler;

namespace Albezo.BusinessServices.Repositories.ServiceScheduler
{
    public interface IResourceLevelingValidatorRepository
    {
        IEnumerable<ServiceSchedulerItemModel> Get(IExecutionContext executionContext);
    }
}
