/*
 * Scheduling validator contract with one synchronous Get that returns ResourceDemandModel items
 * for an execution context.
 */
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.ResourceScheduling;
using System.Collections.Generic;

namespace Albezo.BusinessServices.Repositories.ResourceScheduling
{
    public interface IProjectedResourceValidatorRepository
    {
        IEnumerable<ResourceDemandModel> Get(IExecutionContext executionContext);
    }
}
