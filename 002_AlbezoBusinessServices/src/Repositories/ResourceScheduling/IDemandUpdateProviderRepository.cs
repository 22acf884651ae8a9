/*
 * Yields DemandType values for an execution context through one synchronous Get; the validation
 * and view-data contracts have this exact shape.
 */
using Albezo.BusinessServices.ResourceScheduling;
using Albezo.CommonServices.Framework;
using System.Collections.Generic;

namespace Albezo.BusinessServices.Repositories.ResourceScheduling
{
    public interface IDemandUpdateProviderRepository
    {
        IEnumerable<DemandType> Get(IExecutionContext executionContext);
    }
}
