using System;
using System.Collections.Generic;
using System.Linq;
using Albezo.CommonServices.Framework;
using Albezo.CommonServices.Locking;
using Albezo.WebApi.Models;

namespace Albezo.BusinessServices.WebEntities.Locks
{
    /// <summary>
    ///     Locks a calendar item.
    /// </summary>
    public class CalendarLocker : EntityLock
    {
        #region Constants

        /// <summary>
        ///     Contains the description to use in locking. 
        /// </summary>
        private const string LockDescription = @"ra.Description";

        /// <summary>
        ///     The entity join.
        /// </summary>
        private const string EntityJoin = "INNER JOIN ResourceAvailability ra WITH (NOLOCK) ON i.LockRequestId = ra.AvailabilityId";

        #endregion

        #region "Constructors (1)"

        /// <summary>
        ///     Initializes a new instance of the <see cref="CalendarLocker" /> class.
        /// </summary>
        /// <param name="connectionProvider">
        ///     The connection Provider.
        /// </param>
        public CalendarLocker(IConnectionProvider connectionProvider)
            : base(connectionProvider, RecordLockType.Calendar)
        {
        }

        #endregion "Constructors"

        #region Methods

        /// <summary>
        ///     Locks all records with a common transaction and returns any locks that failed as a result.
        /// </summary>
        /// <param name="resourceId">
        ///     The resource Id.
        /// </param>
        /// <param name="items">
        ///     A list contaning records to lock.
        /// </param> 
        /// <returns>
        ///     List of records which could not be locked.
        /// </returns>
        public override IEnumerable<LockModel> AcquireLock(Guid resourceId, IEnumerable<LockModel> items)
        {
            // Null items are treated the same as an empty request.
            var lockItems = items != null ? items.ToList() : new List<LockModel>();
            if (!lockItems.Any())
            {
                // Returns early without touching the database; the empty list means nothing
                // failed.
                return lockItems;
            }

            // The items table script must come before the insert script, because the insert reads
            // from that table. The inner join to ResourceAvailability means an id with no
            // availability row is never inserted into RecordLock.
            var query =
                string.Join(
                            string.Empty,
                            GetItemsTableVarFromItemsQuery(resourceId, lockItems),
                            GetInsertQuery(LockDescription, EntityJoin));

            return this.AquireLock(query);
        }

        #endregion
    }
}
