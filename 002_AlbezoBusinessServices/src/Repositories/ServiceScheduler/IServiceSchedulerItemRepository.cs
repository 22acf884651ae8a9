/*
 * Loads scheduler items for one resource in a named time zone, between start and end given as
 * integer UTC offsets.
 */
using System;
using System.Collections.Generic;

using Albezo.WebApi.Models.ServiceScheduler;

namespace Albezo.BusinessServices.Repositories.ServiceScheduler
{
    public interface IServiceSchedulerItemRepository
    {
        IEnumerable<ServiceSchedulerItemModel> GetItems(Guid resourceId, string timeZone, int utcOffsetStart, int utcOffsetEnd);
    }
}
