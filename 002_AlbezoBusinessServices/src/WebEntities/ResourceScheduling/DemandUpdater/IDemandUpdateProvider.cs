/*
 * Saves under an IExecutionContext and returns any BrokenRule items as a read-only collection.
 */
using Albezo.CommonServices.Framework;
using System.Collections.Generic;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandUpdater
{
    public interface IDemandUpdateProvider
    {
        IReadOnlyCollection<BrokenRule> Save(IExecutionContext executionContext);
    }
}
