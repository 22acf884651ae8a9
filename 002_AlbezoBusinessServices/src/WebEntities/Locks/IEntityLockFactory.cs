/*
 * Produces an IEntityLock for a given RecordLockType.
 */
using Albezo.CommonServices.Locking;

namespace Albezo.BusinessServices.WebEntities.Locks
{
    public interface IEntityLockFactory
    {
        IEntityLock Create(RecordLockType recordLockType);
    }
}
