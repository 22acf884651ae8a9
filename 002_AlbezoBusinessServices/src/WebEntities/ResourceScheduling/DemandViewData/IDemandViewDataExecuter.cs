/*
 * Produces view data asynchronously. GetAsync and GetResourceAsync share one signature, taking a
 * view and ResourceDemandModel rows and returning ResourceDemandModel rows, and only their names
 * separate demand data from resource data.
 */
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.ResourceScheduling;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandViewData
{
    public interface IDemandViewDataExecuter
    {
        Task<IEnumerable<ResourceDemandModel>> GetAsync(
            IExecutionContext executionContext,
            DemandViewModel viewModel,
            IEnumerable<ResourceDemandModel> demandModels);

        Task<IEnumerable<ResourceDemandModel>> GetResourceAsync(
            IExecutionContext executionContext,
            DemandViewModel viewModel,
            IEnumerable<ResourceDemandModel> demandModels);
    }
}
