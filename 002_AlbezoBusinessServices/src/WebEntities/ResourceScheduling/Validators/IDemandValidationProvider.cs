/*
 * Returns the IDemandValidator instances for an IExecutionContext, with an overload that also
 * takes DemandType values.
 */
using Albezo.BusinessServices.ResourceScheduling;
using Albezo.CommonServices.Framework;
using System.Collections.Generic;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.Validators
{
    public interface IDemandValidationProvider
    {
        IEnumerable<IDemandValidator> GetValidators(IExecutionContext executionContext);

        IEnumerable<IDemandValidator> GetValidators(
            IExecutionContext executionContext,
            IEnumerable<DemandType> demandTypes);
    }
}
