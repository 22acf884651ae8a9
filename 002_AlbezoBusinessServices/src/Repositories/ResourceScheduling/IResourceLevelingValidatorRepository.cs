/*
 * One synchronous Get that yields ResourceDemandModel items for an execution context, like its
 * sibling validators.
 */
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.ResourceScheduling;
using System.Collections.Generic;

namespace Albezo.BusinessServices.Repositories.ResourceScheduling
{
    public interface IResourceLevelingValidatorRepository
    {
        IEnumerable<ResourceDemandModel> Get(IExecutionContext executionContext);
    }
}
