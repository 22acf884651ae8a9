using System;
using System.Collections.Generic;
using Albezo.CommonServices.Framework;
using Albezo.CommonServices.Locking;
using Albezo.WebApi.Models;

namespace Albezo.BusinessServices.WebEntities.Locks
{
    /// <summary>
    ///     The resource scheduling worksheet locker.
    /// </summary>
    public class ResourceSchedulingWorksheetLocker : EntityLock
    {
        #region Constructors

        /// <summary>
        ///     Initializes a new instance of the <see cref="ResourceSchedulingWorksheetLocker" /> class.
        /// </summary>
        /// <param name="connectionProvider">
        ///     Represents a database connection to use.
        /// </param>
        public ResourceSchedulingWorksheetLocker(IConnectionProvider connectionProvider) :
            base(connectionProvider, RecordLockType.ResourceSchedulingWorksheet)
        {
        }

        #endregion

        /// <summary>
        ///     The aquire lock.
        /// </summary>
        /// <param name="resourceId">
        ///     The resource Id.
        /// </param>
        /// <param name="items">
        ///     The items.
        /// </param>
        /// <returns>
        ///     <see cref="IEnumerable{LockModel}" />.
        /// </returns>
        public override IEnumerable<LockModel> AcquireLock(Guid resourceId, IEnumerable<LockModel> items)
        {
            // This type takes part in the RecordLockType scheme through its constructor, but any
            // call to AcquireLock on it throws NotImplementedException. Callers must not send
            // worksheet lock requests through this method.
            throw new NotImplementedException();
        }
    }
}
