/*
 * Acquires and releases locks for a resource. Locks are acquired from LockModel items but released
 * either by item Guids or by RecordLockType.
 */
using System;
using System.Collections.Generic;
using Albezo.WebApi.Models;

namespace Albezo.BusinessServices.WebEntities.Locks
{
    using Albezo.CommonServices.Locking;

    public interface IEntityLock
    {
        IEnumerable<LockModel> AcquireLock(Guid resourceId, IEnumerable<LockModel> items);
        void ReleaseLock(Guid resourceId, IEnumerable<Guid> items);
        void ReleaseLock(Guid resourceId, RecordLockType lockedFrom);
    }
}
