/*
 * Chooses an IDemandViewDataSubProvider in one of two ways: from view columns plus an entity,
 * provider and demand type, or from UDF columns, one UDF entity entry and the demand rows to fill.
 * Because the sub-provider's GetAsync takes no arguments, every input it uses must be given here.
 */
using Albezo.BusinessServices.ResourceScheduling;
using Albezo.CommonServices;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.ResourceScheduling;
using System.Collections.Generic;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandViewData.DataSubProviders
{
    public interface IDemandViewSubProviderFactory
    {
        IDemandViewDataSubProvider Get(
            IExecutionContext executionContext,
            IEnumerable<DemandViewColumnModel> columns,
            AlbezoEntity entity,
            DemandProvider provider,
            DemandType demandType);

        IDemandViewDataSubProvider Get(
            IExecutionContext executionContext,
            IEnumerable<DemandViewColumnModel> udfColumns,
            KeyValuePair<UDFEntity, System.Tuple<string, string>> udfEntity,
            IEnumerable<ResourceDemandModel> entities);
    }
}
