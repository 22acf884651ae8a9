/*
 * Validates under an IExecutionContext and returns BrokenRule items read-only. The second overload
 * also takes the DemandType values to validate.
 */
using Albezo.BusinessServices.ResourceScheduling;
using Albezo.CommonServices.Framework;
using System.Collections.Generic;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandValidators
{
    public interface IDemandValidationExecuter
    {
        IReadOnlyCollection<BrokenRule> Validate(IExecutionContext executionContext);

        IReadOnlyCollection<BrokenRule> Validate(
            IExecutionContext executionContext,
            IEnumerable<DemandType> demandTypes);
    }
}
