/*
 * Demand view contract in which every member takes an IExecutionContext first. Views are created,
 * read, changed and deleted as a DemandViewModel or by Guid, ExecuteViewAsync yields
 * ResourceDemandModel rows, and BrokenRules is inherited from IBrokenRules.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.ResourceScheduling;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandView
{
    public interface IDemandViewEntity : IBrokenRules
    {
        DemandViewModel Add(IExecutionContext executionContext, DemandViewModel view);
        void Delete(IExecutionContext executionContext, Guid viewId);
        Task<IEnumerable<ResourceDemandModel>> ExecuteViewAsync(IExecutionContext executionContext, Guid viewId, bool forceExecution = false);
        DemandViewModel Get(IExecutionContext executionContext, Guid viewId);
        IEnumerable<DemandViewModel> Get(IExecutionContext executionContext);
        DemandViewModel Update(IExecutionContext executionContext, DemandViewModel view);
    }
}
