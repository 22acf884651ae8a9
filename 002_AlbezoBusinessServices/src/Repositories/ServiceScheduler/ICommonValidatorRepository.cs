/*
 * Like the resource scheduling validators but for ServiceSchedulerItemModel items, through one
 * synchronous Get for an execution context.
 */
using System.Collections.Generic;

using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.ServiceScheduler;

namespace Albezo.BusinessServices.Repositories.ServiceScheduler
{
    public interface ICommonValidatorRepository
    {
        IEnumerable<ServiceSchedulerItemModel> Get(IExecutionContext executionContext);
    }
}
