/*
 * Lists ServiceSchedulerTaskModel items selected by both a resource id and a customer id.
 */
using System;
using System.Collections.Generic;

using Albezo.WebApi.Models.ServiceScheduler;

namespace Albezo.BusinessServices.Repositories.ServiceScheduler
{
    public interface IServiceSchedulerTasksRepository
    {
        IEnumerable<ServiceSchedulerTaskModel> GetTasks(Guid resourceId, Guid customerId);
    }
}
