/*
 * Validates under an IExecutionContext and returns the resulting BrokenRule items as a read-only
 * collection.
 */
using Albezo.CommonServices.Framework;
using System.Collections.Generic;

namespace Albezo.BusinessServices.WebEntities.ServiceScheduler.Validators
{
    public interface IServiceSchedulerValidatorExecuter
    {
        IReadOnlyCollection<BrokenRule> Validate(IExecutionContext executionContext);
    }
}
