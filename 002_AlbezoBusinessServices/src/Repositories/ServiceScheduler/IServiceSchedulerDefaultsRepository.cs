/*
 * Returns the service scheduler defaults model of one resource, looked up by id.
 */
using System;

using Albezo.WebApi.Models.ServiceScheduler;

namespace Albezo.BusinessServices.Repositories.ServiceScheduler
{
    public interface IServiceSchedulerDefaultsRepository
    {
        ServiceSchedulerDefaultsModel Get(Guid resourceId);
    }
}
