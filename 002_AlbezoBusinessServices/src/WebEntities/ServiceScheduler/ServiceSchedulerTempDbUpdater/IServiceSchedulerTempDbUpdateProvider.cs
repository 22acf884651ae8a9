/*
 * Preserves client changes to ServiceSchedulerItemModel entries under an IExecutionContext, in
 * contrast to ITempDbDemandHelper.PreserveClientChanges, which takes a resource id instead.
 */
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.ServiceScheduler;
using System.Collections.Generic;

namespace Albezo.BusinessServices.WebEntities.ServiceScheduler.ServiceSchedulerTempDbUpdater
{
    public interface IServiceSchedulerTempDbUpdateProvider
    {
        void PreserveClientChanges(
            IExecutionContext executionContext,
            IEnumerable<ServiceSchedulerItemModel> entities);
    }
}
