/*
 * Yields IDemandViewDataProvider instances, either for a view together with its demand types and
 * demand rows, or, with no arguments, the resource data providers.
 */
using Albezo.BusinessServices.ResourceScheduling;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.ResourceScheduling;
using System.Collections.Generic;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandViewData
{
    public interface IDemandViewDataController
    {
        IEnumerable<IDemandViewDataProvider> GetDataProviders(
            IExecutionContext executionContext,
            DemandViewModel viewModel,
            IEnumerable<DemandType> demandTypes,
            IEnumerable<ResourceDemandModel> demandModels);

        IEnumerable<IDemandViewDataProvider> GetResourceDataProviders();
    }
}
