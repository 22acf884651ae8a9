/*
 * Reloads only the listed item ids for one resource and time zone, returning them as
 * ServiceSchedulerItemModel items.
 */
using System;
using System.Collections.Generic;

using Albezo.WebApi.Models.ServiceScheduler;

namespace Albezo.BusinessServices.Repositories.ServiceScheduler
{
    public interface IServiceSchedulerRefreshItemRepository
    {
        IEnumerable<ServiceSchedulerItemModel> RefreshItems(Guid resourceId, string timeZone, List<Guid> itemsId);
    }
}
