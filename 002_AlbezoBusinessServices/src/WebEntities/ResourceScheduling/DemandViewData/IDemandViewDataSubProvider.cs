/*
 * Parameterless asynchronous fetch of ResourceDemandModel rows; its inputs come from whoever
 * constructs it, such as IDemandViewSubProviderFactory.
 */
using Albezo.WebApi.Models.ResourceScheduling;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandViewData
{
    public interface IDemandViewDataSubProvider
    {
        Task<IEnumerable<ResourceDemandModel>> GetAsync();
    }
}
