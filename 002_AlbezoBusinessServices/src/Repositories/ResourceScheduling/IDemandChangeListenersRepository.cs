using System;
using System.Collections.Generic;

using Albezo.CommonServices.Messaging;

namespace Albezo.BusinessServices.Repositories.ResourceScheduling
{
    /// <summary>
    /// Also a publisher, so change lookups and message publishing share one repository.
    /// </summary>
    public interface IDemandChangeListenersRepository : IPublisherRepository
    {
        /// <summary>
        /// Each tuple reports whether the message for a resource manager has already been
        /// processed.
        /// </summary>
        IEnumerable<(Guid messageId, Guid resourceManagerId, bool messageProcessed)> Get(IEnumerable<Guid> entityId);
    }
}
