/*
 * Builds one ResourceDemandModel of group information from a view, its demand items and a
 * createAccess map from Guid to byte.
 */
using System.Collections.Generic;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.ResourceScheduling;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandView
{
    public interface IDemandViewGroupInfoExecuter
    {
        ResourceDemandModel ExecuteGroupInfomation(
            IExecutionContext executionContext,
            DemandViewModel viewModel,
            IEnumerable<ResourceDemandModel> demandItems,
            IDictionary<System.Guid, byte> createAccess);
    }
}
