/*
 * Ties the base EntityLock behavior to RecordLockType.ServiceScheduler and overrides nothing, so
 * all its lock handling comes from the base class.
 */
using Albezo.CommonServices.Framework;
using Albezo.CommonServices.Locking;

namespace Albezo.BusinessServices.WebEntities.Locks
{
    public class ServiceSchedulerLocker : EntityLock
    {
        public ServiceSchedulerLocker(IConnectionProvider connectionProvider)
            : base(connectionProvider, RecordLockType.ServiceScheduler)
        { }
    }
}
