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
        /// Each tuple holds a demand being listened to, the resource listening to it and whether
        /// the demand is only a dependency of that resource's worksheet items.
        /// </summary>
        IEnumerable<(Guid DemandId, Guid ResourceId, bool IsDependency)> Get(IEnumerable<Guid> entityId);
    }
}
