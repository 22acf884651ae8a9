/*
 * Saver tied to a single DemandType that returns the DemandChange records produced when it saves
 * under an IExecutionContext.
 */
using System.Collections.Generic;
using Albezo.BusinessServices.Publishers;
using Albezo.BusinessServices.ResourceScheduling;
using Albezo.CommonServices.Framework;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandUpdater
{
    public interface IDemandUpdater
    {
        DemandType DemandType { get; }

        IEnumerable<DemandChange> Save(IExecutionContext executionContext);
    }
}
