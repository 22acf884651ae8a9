/*
 * One synchronous Get that yields ResourceDemandModel items for an execution context, the same
 * shape as the other scheduling validators.
 */
using System.Collections.Generic;

using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.ResourceScheduling;

namespace Albezo.BusinessServices.Repositories.ResourceScheduling
{
    public interface ICalendarValidatorRepository
    {
        IEnumerable<ResourceDemandModel> Get(IExecutionContext executionContext);
    }
}
