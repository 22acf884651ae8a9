/*
 * Reads committed items for one resource, bounded by two integer UTC offsets for start and end.
 */
using System;
using System.Collections.Generic;

namespace Albezo.BusinessServices.Repositories.ServiceScheduler
{
    public interface IServiceSchedulerCommittedItemsRepository
    {
        IEnumerable<ServiceSchedulerCommittedItem> GetCommittedItems(Guid resourceId, int utcOffsetStart, int utcOffsetEnd);
    }
}
