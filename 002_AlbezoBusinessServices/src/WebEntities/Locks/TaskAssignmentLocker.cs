/*
 * Locks task assignments, tasks and project team rows by building one SQL batch and handing it to
 * the base class. The batch first declares the requested items as @Items through the base helper.
 * LoadDependentItems then adds related rows to @Items, and GetInsertQuery selects every row that
 * is not already blocked. The batch stages those rows in @RecordLock and inserts them into
 * RecordLock inside a transaction. The order is fixed: @Items must exist before the dependency
 * step reads it, and dependent rows must be added before the lock selects run, or they would never
 * be locked.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Albezo.CommonServices.Framework;
using Albezo.CommonServices.Locking;
using Albezo.WebApi.Models;

namespace Albezo.BusinessServices.WebEntities.Locks
{
    /// <summary>
    ///     Acquires locks for task assignments.
    /// </summary>
    public class TaskAssignmentLocker : EntityLock
    {
        #region Constants

        /// <summary>
        ///     The query that inserts rows into RecordLock.
        /// </summary>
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
{0}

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

        /// <summary>
        ///     The query that loads assignment locks based on the items provided.
        /// </summary>
        private const string AssignmentLocksQuery =
            @"SELECT i.LockRequestId,
       i.RecordType,
       CAST(t.Name AS NVARCHAR(255)),
       @CreatedBy CreatedBy,
       @CreatedOn CreatedOn,
       i.LockedFrom
FROM @Items i
     INNER JOIN TaskAssignment ta WITH (NOLOCK) ON ta.TaskAssignmentId = i.LockRequestId
                                                   AND i.RecordType = 'ASG'
                                                   AND ta.Deleted = 0x00
     INNER JOIN Tasks t WITH (NOLOCK) ON ta.TaskId = t.TaskId
     INNER JOIN Project p WITH (NOLOCK) ON p.ProjectId = ta.ProjectId
                                           AND p.MSP_ProjectID IS NULL
WHERE NOT EXISTS
(
    --Where an assignment is not already locked.
    SELECT TOP 1 1
    FROM RecordLock rl WITH (NOLOCK)
    WHERE rl.RecordId = i.LockRequestId
    UNION ALL
    --Where the task is not already locked.
    SELECT TOP 1 1
    FROM TaskAssignment ta WITH (NOLOCK)
         INNER JOIN RecordLock rl WITH (NOLOCK) ON rl.RecordId = ta.TaskId
                                                   AND (rl.CreatedBy <> @CreatedBy
                                                        OR isNull(rl.LockedFrom, '') <> 'RSW')
    WHERE ta.TaskAssignmentId = i.LockRequestId
    UNION ALL
    --Where the project is not already locked.
    SELECT TOP 1 1
    FROM TaskAssignment ta WITH (NOLOCK)
    CROSS APPLY FT_GetProjectPPWLocks(t.projectId) r 
     WHERE ta.TaskAssignmentId = i.LockRequestId AND r.RecordType = 'PPW' AND r.RecordId IS NOT NULL
)";

        /// <summary>
        ///     The query that loads task locks based on the items provided.
        /// </summary>
        private const string TaskLocksQuery =
            @"SELECT i.LockRequestId,
       i.RecordType,
       CAST(t.Name AS NVARCHAR(255)),
       @CreatedBy CreatedBy,
       @CreatedOn CreatedOn,
       i.LockedFrom
FROM @Items i
     INNER JOIN Tasks t WITH (NOLOCK) ON t.TaskId = i.LockRequestId
                                         AND i.RecordType = 'TSK'
                                         AND t.Deleted = 0x00
     INNER JOIN Project p WITH (NOLOCK) ON p.ProjectId = t.ProjectId
                                           AND p.MSP_ProjectID IS NULL
WHERE NOT EXISTS
(
    --Where the task is not already locked.
    SELECT TOP 1 1
    FROM RecordLock rl WITH (NOLOCK)
    WHERE rl.RecordId = i.LockRequestId
    UNION ALL
    --Where an assignment is not already locked.
    SELECT TOP 1 1
    FROM TaskAssignment ta WITH (NOLOCK)
         INNER JOIN RecordLock rl WITH (NOLOCK) ON rl.RecordId = ta.TaskAssignmentId
    WHERE ta.TaskId = i.LockRequestId
    UNION ALL
    --Where the project is not already locked.
    SELECT TOP 1 1
    FROM Tasks t WITH (NOLOCK)
         INNER JOIN RecordLock rl WITH (NOLOCK) ON rl.RecordId = t.ProjectId
    WHERE t.TaskId = i.LockRequestId
    UNION ALL
    --Where the project is not already locked in PPW.
    SELECT TOP 1 1
    FROM Tasks t WITH (NOLOCK)
	CROSS APPLY FT_GetProjectPPWLocks(t.projectId) r 
    WHERE t.TaskId = i.LockRequestId AND r.RecordType = 'PPW' AND r.RecordId IS NOT NULL
)";

        /// <summary>
        ///     The query that loads project team locks based on the items provided.
        /// </summary>
        private const string ProjectTeamLocksQuery =
            @"SELECT i.LockRequestId,
       i.RecordType,
       CAST(ISNULL(r.Name, '')+' ('+ISNULL(br.Description, '')+')' AS NVARCHAR(255)) Description,
       @CreatedBy CreatedBy,
       @CreatedOn CreatedOn,
       i.LockedFrom
FROM @Items i
     INNER JOIN ProjectTeam pt WITH (NOLOCK) ON pt.ProjectTeamId = i.LockRequestId
                                                AND i.RecordType = 'PRT'
                                                AND pt.Deleted = 0x00
     LEFT OUTER JOIN Resources r WITH (NOLOCK) ON r.ResourceId = pt.ResourceId
     LEFT OUTER JOIN BillingRole br WITH (NOLOCK) ON pt.BillingRoleId = br.BillingRoleId
WHERE NOT EXISTS
(
    SELECT TOP 1 1
    FROM RecordLock rl WITH (NOLOCK)
    WHERE rl.RecordId = i.LockRequestId
)";

        /// <summary>
        ///     Loads all the new dependent locks.  These are:
        /// 
        ///     1. If the task is locked we also lock all the assignments
        ///     2. If the assignment is locked we also lock the task
        ///     3. If the assignment is not resource specific then we lock the project team        
        /// 
        /// </summary>
        private const string LoadDependentItems =
            @"WITH taskDependencies(ParentLockRequestId,
                      TaskId,
                      LockedFrom)
     AS (
     SELECT i.ParentLockRequestId,
            dt.TaskId,
            i.LockedFrom
     FROM @Items i
          INNER JOIN TaskAssignment ta WITH (NOLOCK) ON i.LockRequestId = ta.TaskAssignmentId
                                                        AND i.RecordType = 'ASG'
          INNER JOIN Tasks t WITH (NOLOCK) ON t.TaskId = ta.TaskId
          INNER JOIN TaskRelation tr WITH (NOLOCK) ON tr.TaskIdentity = t.TaskIdentity
          INNER JOIN TaskRelation td WITH (NOLOCK) ON td.GroupId = tr.GroupId
                                                      AND CHARINDEX('.'+CAST(tr.TaskIdentity AS VARCHAR)+'.', '.'+td.TaskStructure+'.') > 0
          INNER JOIN Tasks dt WITH (NOLOCK) ON dt.TaskIdentity = td.TaskIdentity
     WHERE i.IncludeDependentLocks = 0x01)
     INSERT INTO @Items
            SELECT td.ParentLockRequestId,
                   td.TaskId,
                   'TSK',
                   td.LockedFrom,
                   0,
                   1
            FROM taskDependencies td WITH (NOLOCK)
            UNION
            SELECT td.ParentLockRequestId,
                   ta.TaskAssignmentId,
                   'ASG',
                   td.LockedFrom,
                   0,
                   1
            FROM taskDependencies td WITH (NOLOCK)
                 INNER JOIN TaskAssignment ta WITH (NOLOCK) ON ta.TaskId = td.TaskId
            UNION
            SELECT i.ParentLockRequestId,
                   ta.TaskId,
                   'TSK',
                   i.LockedFrom,
                   0,
                   1
            FROM @Items i
                 INNER JOIN TaskAssignment ta WITH (NOLOCK) ON i.LockRequestId = ta.TaskAssignmentId
                                                               AND i.RecordType = 'ASG'                 
            WHERE i.IncludeDependentLocks = 0x01
            UNION     
            SELECT i.ParentLockRequestId,
                    pt.ProjectTeamId,
                    'PRT',
                    i.LockedFrom,
                    0,
                    1
            FROM @Items i
                INNER JOIN TaskAssignment ta WITH (NOLOCK) ON i.LockRequestId = ta.TaskAssignmentId
                                                                AND i.RecordType = 'ASG'
                INNER JOIN ProjectTeam pt WITH (NOLOCK) ON pt.ProjectId = ta.ProjectId
                                                            AND pt.ResourceId = ta.ResourceId
            WHERE i.IncludeDependentLocks = 0x01
                    AND ta.ResourceId <> @NullId;";

        #endregion

        #region Constructors

        /// <summary>
        ///     Initializes a new instance of the <see cref="TaskAssignmentLocker" /> class.
        /// </summary>
        /// <param name="connectionProvider">
        ///     The connection Provider.
        /// </param>
        public TaskAssignmentLocker(IConnectionProvider connectionProvider)
            : base(connectionProvider, RecordLockType.Assignments)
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
            // A null sequence is treated as empty. Calling ToList enumerates the caller's sequence
            // once, so Any and the query builder read the same list rather than enumerating the
            // source again.
            var lockItems = items != null ? items.ToList() : new List<LockModel>();
            // With nothing to lock, no SQL is built and the database is not contacted.
            if (!lockItems.Any())
            {
                // Returns the same empty list that was built above, so the caller gets an empty
                // result rather than null.
                return lockItems;
            }

            // Add a dependency check.
            var query = string.Join(
                                    string.Empty,
                                    this.GetItemsTableVarFromItemsQuery(resourceId, lockItems),
                                    LoadDependentItems,
                                    GetInsertQuery());

            // The composed batch runs as a single command through the base AquireLock, and its
            // result is returned unchanged. The parameters the SQL uses, such as @CreatedBy,
            // @CreatedOn and @NullId, are not set in this file.
            return this.AquireLock(query);
        }

        /// <summary>
        ///     The get insert query.
        /// </summary>
        /// <returns>
        ///     <see cref="string" />.
        /// </returns>
        private static string GetInsertQuery()
        {
            // Each select keeps only rows whose RecordType is its own: 'ASG', 'TSK' or 'PRT'. An
            // item therefore feeds at most one branch, and rows with any other type are dropped.
            // The assignment and task branches also skip deleted rows and projects where
            // MSP_ProjectID is set. An existing task lock blocks an assignment unless the same
            // user created it and its LockedFrom is 'RSW'. A task is blocked by a lock on itself,
            // on any of its assignments, or on its project.
            var queries = new[] { AssignmentLocksQuery, TaskLocksQuery, ProjectTeamLocksQuery };
            // The three selects are joined with UNION, which removes rows that are exact
            // duplicates, and the result replaces {0} in InsertLocksQuery. Because string.Format
            // is used, any literal brace added to InsertLocksQuery must be doubled, or the format
            // call throws. This is the parameterless private overload, not the description and
            // join form that the other lockers call. In the batch, the NOT EXISTS test runs again
            // under UPDLOCK and HOLDLOCK inside the transaction. This way a lock taken after the
            // NOLOCK checks is still not duplicated.
            return string.Format(InsertLocksQuery, string.Join(Environment.NewLine + " UNION " + Environment.NewLine, queries));
        }

        #endregion
    }
}
