using System;
using System.Collections.Generic;
using System.Linq;
using Albezo.CommonServices.Framework;
using Albezo.CommonServices.Locking;
using Albezo.WebApi.Models;

namespace Albezo.BusinessServices.WebEntities.Locks
{
    /// <summary>
    ///     Provides record locking for request demands.
    /// </summary>
    public class RequestDemandLocker : EntityLock
    {
        #region Constants

        /// <summary>
        ///     Contains the description to use in locking. 
        /// </summary>
        private const string LockDescription = @"CAST(isNull(r.Name, '') + ' (' + ISNULL(fd.Name,'') +')' AS NVARCHAR(255))";

        /// <summary>
        ///     Contains the joins needed to obtain record information.
        /// </summary>
        private const string EntityJoin = @"INNER JOIN RequestDemand rd WITH (NOLOCK) ON i.LockRequestId = rd.RequestDemandId
LEFT OUTER JOIN Resources r WITH (NOLOCK) ON r.ResourceId = rd.ResourceId
LEFT OUTER JOIN FunctionDescription fd WITH (NOLOCK) ON rd.FunctionId = fd.FunctionId";

        #endregion

        #region Constructors

        /// <summary>
        ///     Initializes a new instance of the <see cref="RequestDemandLocker" /> class.
        /// </summary>
        /// <param name="connectionProvider">
        ///     The connection Provider.
        /// </param>
        public RequestDemandLocker(IConnectionProvider connectionProvider)
            : base(connectionProvider, RecordLockType.RequestDemand)
        {
        }

        #endregion

        #region Methods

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
            // A null sequence is treated as empty, and the list is materialised once before the
            // items table is built from it.
            var lockItems = items != null ? items.ToList() : new List<LockModel>();
            if (!lockItems.Any())
            {
                // An empty request sends no query and returns the empty list.
                return lockItems;
            }

            // The description has the form "name (function)". ISNULL on both parts keeps a missing
            // resource or function from making the whole description NULL; for example a demand
            // with no resource gets " (Developer)". The left joins keep demands that have no
            // resource or function.
            var query = string.Join(
                                    string.Empty,
                                    this.GetItemsTableVarFromItemsQuery(resourceId, lockItems),
                                    GetInsertQuery(LockDescription, EntityJoin));

            // The returned items are the ones the shared base logic reports as not locked.
            return this.AquireLock(query);
        }

        #endregion
    }
}
