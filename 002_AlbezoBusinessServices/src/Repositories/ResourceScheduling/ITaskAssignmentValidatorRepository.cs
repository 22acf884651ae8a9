/*
 * Scheduling validator with one synchronous Get returning ResourceDemandModel items for an
 * execution context.
 */
using System.Collections.Generic;

using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.ResourceScheduling;

namespace Albezo.BusinessServices.Repositories.ResourceScheduling
{
    public interface ITaskAssignmentValidatorRepository
    {
        IEnumerable<ResourceDemandModel> Get(IExecutionContext executionContext);
    }
}
