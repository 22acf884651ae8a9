/*
 * Reads the ServiceSchedulerDefaultsModel for a resource id; this contract offers no update.
 */
using System;
using Albezo.WebApi.Models.ServiceScheduler;

namespace Albezo.BusinessServices.WebEntities.ServiceScheduler.ServiceSchedulerDefaults
{
    public interface IServiceSchedulerDefaultsEntity
    {
        ServiceSchedulerDefaultsModel Get(Guid resourceId);
    }
}
