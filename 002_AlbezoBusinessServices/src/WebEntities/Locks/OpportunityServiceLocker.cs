/*
 * Locks opportunity service records by running a single SQL batch. The batch is a table of the
 * requested items, followed by the base class's insert template filled in with this entity's joins
 * and description expression. When no items are passed, it returns right away without touching the
 * database.
 */
using Albezo.CommonServices.Framework;
using Albezo.CommonServices.Locking;
using System;
using System.Linq;
using System.Collections.Generic;
using Albezo.WebApi.Models;

namespace Albezo.BusinessServices.WebEntities.Locks
{
    public class OpportunityServiceLocker : EntityLock
    {
        public OpportunityServiceLocker(IConnectionProvider connectionProvider)
            : base(connectionProvider, RecordLockType.OpportunityService)
        { }

        /// <summary>
        /// The inner join on Opportunity keeps only services whose opportunity has LockBudget = 0,
        /// so items for any other service get no lock row.
        /// </summary>
        private const string EntityJoin =
        @"INNER JOIN OpportunityServices os WITH (NOLOCK) ON i.LockRequestId = os.ServicesId
INNER JOIN Opportunity o WITH (NOLOCK) ON os.OpportunityId = o.OpportunityId AND o.LockBudget=0x0
LEFT OUTER JOIN Resources r WITH (NOLOCK) ON r.ResourceId = os.ResourceId 
LEFT OUTER JOIN BillingRole br WITH (NOLOCK) ON os.BillingRoleId = br.BillingRoleId";

        /// <summary>
        /// A missing resource or billing role gives empty text, so a role of "Developer" with no
        /// resource yields " (Developer)".
        /// </summary>
        private const string LockDescription =
            "CAST(ISNULL(r.Name,'') + ' (' + ISNULL(br.Description,'') +')' AS NVARCHAR(255))";

        /// <inheritdoc />
        public override IEnumerable<LockModel> AcquireLock(Guid resourceId, IEnumerable<LockModel> items)
        {
            // Reads the input once into a list, so it is not enumerated again; a null input
            // becomes an empty list.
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

            // The pieces are joined with no separator, so each one must end as complete SQL.
            return AquireLock(string.Join(string.Empty, queries));
        }
    }
}
