/*
 * Data provider tagged with ProviderDemandType that asynchronously returns ResourceDemandModel
 * rows for the given view columns and input entities.
 */
using Albezo.BusinessServices.ResourceScheduling;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.ResourceScheduling;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandViewData
{
    public interface IDemandViewDataProvider
    {
        DemandType ProviderDemandType { get; }

        Task<IEnumerable<ResourceDemandModel>> GetAsync(
            IExecutionContext executionContext,
            IEnumerable<DemandViewColumnModel> columns,
            IEnumerable<ResourceDemandModel> entities);
    }
}
