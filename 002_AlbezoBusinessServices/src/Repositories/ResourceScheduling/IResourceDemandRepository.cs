/*
 * Writes ResourceDemandModel items back for one resource: PreserveClientChanges keeps client
 * edits, and RefreshTempDbData refreshes TempDb data under an execution context.
 */
using System;
using System.Collections.Generic;

using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.ResourceScheduling;

namespace Albezo.BusinessServices.Repositories.ResourceScheduling
{
    public interface IResourceDemandRepository
    {
        void PreserveClientChanges(Guid resourceId, IEnumerable<ResourceDemandModel> entities);

        void RefreshTempDbData(IExecutionContext executionContext, IEnumerable<ResourceDemandModel> entities);
    }
}
