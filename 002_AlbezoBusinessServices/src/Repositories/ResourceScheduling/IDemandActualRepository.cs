/*
 * One synchronous Get that yields DemandActualModel items for the caller's execution context.
 */
using System.Collections.Generic;

using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.ResourceScheduling;

namespace Albezo.BusinessServices.Repositories.ResourceScheduling
{
    public interface IDemandActualRepository
    {
        IEnumerable<DemandActualModel> Get(IExecutionContext executionContext);
    }
}
