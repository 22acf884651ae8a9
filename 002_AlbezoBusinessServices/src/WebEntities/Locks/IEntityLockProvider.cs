using System;
using System.Collections.Generic;
using Albezo.WebApi.Models;

namespace Albezo.BusinessServices.WebEntities.Locks
{
    using Albezo.CommonServices.Locking;

    /// <summary>
    /// Functionality to support record locking across a range of business services.
    /// </summary>
    public interface IEntityLockProvider
    {
        /// <summary>
        /// Returns lock models that describe the outcome for each requested item.
        /// </summary>
        IEnumerable<LockModel> AcquireLock(Guid resourceId, IEnumerable<LockModel> items);
        /// <summary>
        /// Reads the current lock holders without acquiring anything.
        /// </summary>
        IEnumerable<LockModel> GetLockInfo(Guid resourceId, IEnumerable<Guid> items);
        /// <summary>
        /// Releases by origin, whereas the overload below releases by record ids.
        /// </summary>
        void ReleaseLock(Guid resourceId, RecordLockType lockedFrom);
        void ReleaseLock(Guid resourceId, IEnumerable<Guid> items);
    }
}
