/*
 * Keeps one resource's client edits of scheduler items, with the same signature shape as
 * PreserveClientChanges on the resource demand repository.
 */
using System;
using System.Collections.Generic;

using Albezo.WebApi.Models.ServiceScheduler;

namespace Albezo.BusinessServices.Repositories.ServiceScheduler
{
    public interface IServiceSchedulerTempDbRepository
    {
        void PreserveClientChanges(Guid resourceId, IEnumerable<ServiceSchedulerItemModel> entities);
    }
}
