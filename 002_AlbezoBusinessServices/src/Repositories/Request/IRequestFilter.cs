/*
 * Adds two settable request criteria to the entity filter contract: a flag and an optional queue
 * id.
 */
using System;

using Albezo.BusinessServices.Repositories.EntityFilter;

namespace Albezo.BusinessServices.Repositories.Request
{
    public interface IRequestFilter : IEntityFilter
    {
        bool IntersectMyRequests { get; set; }

        Guid? RequestQueueId { get; set; }
    }
}
