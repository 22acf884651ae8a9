/*
 * Runs a DemandViewModel asynchronously into ResourceDemandModel rows. Unlike IDemandViewEntity,
 * it takes the view model itself rather than a view id.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.ResourceScheduling;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandView
{
    public interface IDemandViewExecuter
    {
        Task<IEnumerable<ResourceDemandModel>> ExecuteViewAsync(IExecutionContext executionContext, DemandViewModel viewModel, bool forceExecution = false);
    }
}
