/*
 * One synchronous Get yielding DemandType values for an execution context, like the update and
 * validation providers.
 */
using Albezo.BusinessServices.ResourceScheduling;
using Albezo.CommonServices.Framework;
using System.Collections.Generic;

namespace Albezo.BusinessServices.Repositories.ResourceScheduling
{
    public interface IDemandViewDataExecuterRepository
    {
        IEnumerable<DemandType> Get(IExecutionContext executionContext);
    }
}
