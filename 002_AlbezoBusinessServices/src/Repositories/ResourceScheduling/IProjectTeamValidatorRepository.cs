/*
 * One synchronous Get that yields ResourceDemandModel items for an execution context, as the other
 * scheduling validators do.
 */
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.ResourceScheduling;
using System.Collections.Generic;

namespace Albezo.BusinessServices.Repositories.ResourceScheduling
{
    public interface IProjectTeamValidatorRepository
    {
        IEnumerable<ResourceDemandModel> Get(IExecutionContext executionContext);
    }
}
