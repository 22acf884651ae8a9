/*
 * Returns the ServiceSchedulerResourceModel sequence for one resource id in a synchronous call.
 */
using System;
using System.Collections.Generic;

using Albezo.WebApi.Models.ServiceScheduler;

namespace Albezo.BusinessServices.Repositories.ServiceScheduler
{
    public interface IServiceSchedulerResourcesRepository
    {
        IEnumerable<ServiceSchedulerResourceModel> GetResources(Guid resourceId);
    }
}
