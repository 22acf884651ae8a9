/*
 * Returns the IServiceSchedulerValidator instances to run for an IExecutionContext.
 */
using Albezo.CommonServices.Framework;
using System.Collections.Generic;

namespace Albezo.BusinessServices.WebEntities.ServiceScheduler.Validators
{
    public interface IServiceSchedulerValidatorProvider
    {
        IEnumerable<IServiceSchedulerValidator> GetValidators(IExecutionContext executionContext);
    }
}
