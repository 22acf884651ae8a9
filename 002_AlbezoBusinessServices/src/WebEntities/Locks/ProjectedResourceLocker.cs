/*
 * Locks projected resource records with one SQL batch: the requested items as a table, then the
 * base class's insert template filled in with this entity's joins and description. An empty or
 * null input returns an empty list without running a query.
 */
using Albezo.CommonServices.Framework;
using Albezo.CommonServices.Locking;
using System;
using System.Linq;
using System.Collections.Generic;
using Albezo.WebApi.Models;

namespace Albezo.BusinessServices.WebEntities.Locks
{
    public class ProjectedResourceLocker : EntityLock
    {
        public ProjectedResourceLocker(IConnectionProvider connectionProvider)
            : base(connectionProvider, RecordLockType.ProjectedResource)
        { }

        /// <summary>
        /// Only items matching a ProjectedResources row get a lock; resource and billing role are
        /// left joins, so a missing one does not drop the item.
        /// </summary>
        private const string EntityJoin =
        @"INNER JOIN ProjectedResources pr WITH (NOLOCK) ON i.LockRequestId = pr.ProjectedResourceId
LEFT OUTER JOIN Resources r WITH (NOLOCK) ON r.ResourceId = pr.ResourceId
LEFT OUTER JOIN BillingRole br WITH (NOLOCK) ON pr.BillingRoleId = br.BillingRoleId";

        /// <summary>
        /// Gives "Name (Role)", with empty text for a missing name or role.
        /// </summary>
        private const string LockDescription =
         "CAST(ISNULL(r.Name,'') + ' (' + ISNULL(br.Description,'') +')' AS NVARCHAR(255))";

        /// <inheritdoc />
        public override IEnumerable<LockModel> AcquireLock(Guid resourceId, IEnumerable<LockModel> items)
        {
            // Reads the input once; null becomes an empty list.
            var toBeLocked = (items != null ? items.ToList() : null) ?? new List<LockModel>();

            if (!toBeLocked.Any())
            {
                return toBeLocked;
            }

            var queries = new[]
            {
                GetItemsTableVarFromItemsQuery(resourceId, toBeLocked),
                GetInsertQuery(LockDescription, EntityJoin)
            };

            // The items part comes first so the insert part can read its rows.
            return AquireLock(string.Join(string.Empty, queries));
        }
    }
}
