/*
 * Same shape as the update provider: one synchronous Get yielding DemandType values for an
 * execution context.
 */
using Albezo.BusinessServices.ResourceScheduling;
using Albezo.CommonServices.Framework;
using System.Collections.Generic;

namespace Albezo.BusinessServices.Repositories.ResourceScheduling
{
    public interface IDemandValidationProviderRepository
    {
        IEnumerable<DemandType> Get(IExecutionContext executionContext);
    }
}
