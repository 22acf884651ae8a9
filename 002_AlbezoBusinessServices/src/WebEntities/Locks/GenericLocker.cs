using Albezo.CommonServices.Framework;
using Albezo.CommonServices.Locking;

namespace Albezo.BusinessServices.WebEntities.Locks
{
    /// <summary>
    /// Generic lock entity for simple locks that do not require special processing.
    /// </summary>
    public class GenericLocker : EntityLock
    {
        /// <summary>
        /// Always locks with the OpportunitySkill record type, whatever the entity.
        /// </summary>
        public GenericLocker(IConnectionProvider connectionProvider)
            : base(connectionProvider, RecordLockType.OpportunitySkill)
        {   
        }
    }
}
