using System.Data.SqlClient;


using CommonServices = Albezo.CommonServices;
using Shared = Albezo.CommonServices.Shared;

namespace Albezo.CommonServices.Locking
{
    /// <summary>
    /// Holds a lock on one record on behalf of an entity.
    /// </summary>
    public interface IRecordLock
    {
        RecordLockEntity RecordLock { get; }

        /// <summary>
        /// Takes the write lock; pair it with ReleaseLock.
        /// </summary>
        void AquireLock();

        /// <summary>
        /// Call this function to place a Read lock
        /// </summary>
        void ReadLock();

        /// <summary>
        /// Should run even when the work fails, or the record stays locked.
        /// </summary>
        void ReleaseLock();
    }
}
