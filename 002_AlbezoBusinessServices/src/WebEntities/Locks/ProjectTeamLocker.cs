/*
 * Locks project team members and, when asked, the records that depend on them, all in one SQL
 * batch. The batch first builds the items table, then LoadDependentItems adds the dependent team
 * and resource request rows to @Items. Last, the insert template fills @RecordLock from a union of
 * the team select and the request select. Inside a transaction it copies into RecordLock only the
 * rows whose RecordId has no lock yet. The UPDLOCK, HOLDLOCK hint on that check holds its locks
 * until COMMIT, so two batches running at once cannot both insert the same RecordId.
 */
using Albezo.CommonServices.Framework;
using Albezo.CommonServices.Locking;
using System;
using System.Collections.Generic;
using System.Linq;
using Albezo.WebApi.Models;

namespace Albezo.BusinessServices.WebEntities.Locks
{
    public class ProjectTeamLocker : EntityLock
    {
        public ProjectTeamLocker(IConnectionProvider connectionProvider)
            : base(connectionProvider, RecordLockType.ProjectTeam)
        { }

        //This is overwritten because we want to pass items that can include records we have to look up instead of having an entity join pattern in the template query.
        /// <inheritdoc />
        public override IEnumerable<LockModel> AcquireLock(Guid resourceId, IEnumerable<LockModel> items)
        {
            var toBeLocked = (items != null ? items.ToList() : null) ?? new List<LockModel>();
            // An empty or null input returns an empty list and sends no query.
            if (!toBeLocked.Any()) { return toBeLocked; }

            // Dependent items must be loaded after the items table exists and before the insert
            // reads @Items, or the dependent rows would not be locked.
            var queries = new[] { GetItemsTableVarFromItemsQuery(resourceId, toBeLocked), LoadDependentItems, GetInsertQuery() };

            // The three parts are joined with no separator, so each must end as complete SQL.
            return AquireLock(string.Join(string.Empty, queries));
        }

        //Project team requires custom insert logic.
        private const string InsertLocksQuery =
@"DECLARE @RecordLock TABLE
(RecordId    UNIQUEIDENTIFIER,
 RecordType  VARCHAR(3),
 Description NVARCHAR(255),
 CreatedBy   UNIQUEIDENTIFIER,
 CreatedOn   DATETIME,
 LockedFrom  VARCHAR(3)
);

INSERT INTO @RecordLock
(RecordId,
 RecordType,
 Description,
 CreatedBy,
 CreatedOn,
 LockedFrom
)
{0};

BEGIN TRAN;
INSERT INTO dbo.RecordLock 
(RecordId,
 RecordType,
 Description,
 CreatedBy,
 CreatedOn,
 LockedFrom
)
       SELECT i.RecordId,
              i.RecordType,
              i.Description,
              i.CreatedBy,
              i.CreatedOn,
              i.LockedFrom
       FROM @RecordLock i 
       WHERE NOT EXISTS
(
    SELECT TOP 1 1
    FROM RecordLock rl WITH (UPDLOCK, HOLDLOCK)
    WHERE rl.RecordId = i.RecordId
);
COMMIT;";

        private const string ProjectTeamLocksQuery =
@"SELECT i.LockRequestId,
       i.RecordType,
       CAST(ISNULL(r.Name, '')+' ('+ISNULL(br.Description, '')+')' AS NVARCHAR(255)),
       @CreatedBy CreatedBy,
       @CreatedOn CreatedOn,
       i.LockedFrom
FROM @Items i
     INNER JOIN ProjectTeam pt WITH (NOLOCK) ON i.LockRequestId = pt.ProjectTeamId
                                                AND pt.Deleted = 0x00
     LEFT OUTER JOIN Resources r WITH (NOLOCK) ON r.ResourceId = pt.ResourceId
     LEFT OUTER JOIN BillingRole br WITH (NOLOCK) ON pt.BillingRoleId = br.BillingRoleId
WHERE NOT EXISTS
(
    --Where the project team is not already locked
    SELECT TOP 1 1
    FROM RecordLock rl WITH (NOLOCK)
    WHERE rl.RecordId = i.LockRequestId    
)";

        //Resource requests use the request number as the lock description.
        private const string ResourceRequestLocksQuery =
@"SELECT i.LockRequestId,
       i.RecordType,
       rrd.RequestNumber,
       @CreatedBy CreatedBy,
       @CreatedOn CreatedOn,
       i.LockedFrom
FROM @Items i     
     INNER JOIN ResourceRequestDetail rrd WITH (NOLOCK) ON rrd.RequestId = i.LockRequestId
WHERE NOT EXISTS
(
    --Where the resource request is not already locked
    SELECT TOP 1 1
    FROM RecordLock rl WITH (NOLOCK)
    WHERE rl.RecordId = i.LockRequestId
)";

        private const string LoadDependentItems =
@"WITH dependencies(ParentLockRequestId,
                  ProjectTeamId,
                  LockedFrom)
     AS (SELECT DISTINCT
                i.ParentLockRequestId,
                dpt.ProjectTeamId,
                i.LockedFrom
         FROM @Items i
              INNER JOIN ProjectTeam pt WITH (NOLOCK) ON pt.ProjectTeamId = i.LockRequestId
                                                         AND i.RecordType = 'PRT'
                                                         AND pt.ResourceId <> @NullId
                                                         AND pt.Deleted = 0x00
              INNER JOIN TaskAssignment ta WITH (NOLOCK) ON ta.ProjectId = pt.ProjectId
                                                            AND ta.ResourceId = pt.ResourceId
                                                            AND ta.Deleted = 0x00
              INNER JOIN ProjectTeam dpt WITH (NOLOCK) ON dpt.ProjectId = ta.ProjectId
                                                          AND dpt.ResourceId = ta.ResourceId
                                                          AND dpt.Deleted = 0x00
         WHERE i.IncludeDependentLocks = 0x01)
     INSERT INTO @Items
            SELECT d.ParentLockRequestId,
                   d.ProjectTeamId,
                   'PRT',
                   d.LockedFrom,
                   0,
                   1
            FROM dependencies d WITH (NOLOCK)
            WHERE d.ParentLockRequestId <> d.ProjectTeamId
            UNION
            SELECT i.ParentLockRequestId,
                   pt.RequestId,
                   'PRR',
                   i.LockedFrom,
                   0,
                   1
            FROM @Items i
                 INNER JOIN ProjectTeam pt WITH (NOLOCK) ON i.LockRequestId = pt.ProjectTeamId
                                                            AND i.RecordType = 'PRT'
                                                            AND pt.Deleted = 0x00
                                                            AND pt.RequestId IS NOT NULL
            WHERE i.IncludeDependentLocks = 0x01;";

        //unions all the "locking queries" into one query
        private static string GetInsertQuery()
        {
            // Both selects return the same six columns, in the order of @RecordLock's insert list.
            var queries = new[]
            {
                ProjectTeamLocksQuery,
                ResourceRequestLocksQuery
            };

            // The selects are joined with UNION, which removes duplicate rows, and the result
            // replaces {0}. Any literal brace added to InsertLocksQuery would break string.Format.
            return string.Format(InsertLocksQuery, string.Join($"UNION {Environment.NewLine}", queries));
        }
    }
}
