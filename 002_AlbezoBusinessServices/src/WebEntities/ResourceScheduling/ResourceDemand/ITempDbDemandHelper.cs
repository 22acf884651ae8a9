/*
 * Helper around stored demand data: it reads DemandActualModel records for a context, preserves
 * client changes to ResourceDemandModel rows for a resource, and asynchronously refreshes rows for
 * a view identified by id.
 */
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.ResourceScheduling;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data.Common;
using System.Threading.Tasks;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.ResourceDemand
{
    public interface ITempDbDemandHelper
    {
        IEnumerable<DemandActualModel> GetDemandActuals(IExecutionContext executionContext);

        void PreserveClientChanges(Guid resourceId, IEnumerable<ResourceDemandModel> entities);

        Task<IEnumerable<ResourceDemandModel>> RefreshEntitiesAsync(IExecutionContext executionContext, Guid viewId, IEnumerable<ResourceDemandModel> entities);
    }
}
