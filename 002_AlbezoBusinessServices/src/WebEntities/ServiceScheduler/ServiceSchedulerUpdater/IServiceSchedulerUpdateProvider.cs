/*
 * Saves under an IExecutionContext, taking an ignoreWarnings flag, and returns any BrokenRule
 * items read-only.
 */
using Albezo.CommonServices.Framework;
using System.Collections.Generic;

namespace Albezo.BusinessServices.WebEntities.ServiceScheduler.ServiceSchedulerUpdater
{
    public interface IServiceSchedulerUpdateProvider
    {
        IReadOnlyCollection<BrokenRule> Save(IExecutionContext executionContext, bool ignoreWarnings);
    }
}
