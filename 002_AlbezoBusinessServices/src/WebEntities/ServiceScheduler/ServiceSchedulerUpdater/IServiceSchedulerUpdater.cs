/*
 * Saves under an IExecutionContext using a supplied IConnectionProvider and returns the
 * DemandChange records it produced.
 */
using Albezo.BusinessServices.Publishers;
using Albezo.CommonServices.Framework;
using System.Collections.Generic;

namespace Albezo.BusinessServices.WebEntities.ServiceScheduler.ServiceSchedulerUpdater
{
    public interface IServiceSchedulerUpdater
    {
        IEnumerable<DemandChange> Save(IExecutionContext executionContext, IConnectionProvider connectionProvider);
    }
}
