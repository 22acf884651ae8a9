using System;
using System.Collections.Generic;
using System.Linq;
using Albezo.CommonServices.Framework;
using Albezo.CommonServices.Locking;
using Albezo.WebApi.Models;

namespace Albezo.BusinessServices.WebEntities.Locks
{
    /// <summary>
    /// The class to lock tasks and their children.
    /// </summary>
    public class TaskLocker : EntityLock
    {
        /// <summary>
        /// Queries to insert return task lock requests into the database.
        /// <remarks>They are simple table value constructors for their given lock types.</remarks>
        /// </summary>
        private const string TaskLocksQuery = @"SELECT i.LockRequestId,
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
        /// The query to execute the inserts of entity locks.
        /// </summary>
        private const string InsertLocksQuery = @"DECLARE @RecordLock TABLE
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
        /// Initializes a new instance of the <see cref="TaskLocker"/> class.
        /// </summary>
        /// <param name="connectionProvider">The connection provider.</param>
        public TaskLocker(IConnectionProvider connectionProvider)
            : base(connectionProvider, RecordLockType.TaskRecordLock)
        {
        }

        /// <summary>
        /// Acquires the lock.
        /// </summary>
        /// <param name="resourceId">The resource id aquireing the lock.</param>
        /// <param name="items">The items requested to be locked.</param>
        /// <returns>Returns a list of items that were locked.</returns>
        public override IEnumerable<LockModel> AcquireLock(Guid resourceId, IEnumerable<LockModel> items)
        {
            // A null sequence is treated as empty, and the list is materialized once so the
            // emptiness check and the query builder read the same items.
            var list = (items?.ToList()) ?? new List<LockModel>();

            //In this case simply return an empty list.
            if (!list.Any()) return list;

            // The items table variable has to be declared first, because the lock query built next
            // selects from @Items and expects it to exist in the same batch.
            string query = GetItemsTableVarFromItemsQuery(resourceId, list);
            query += GetInsertQuery();

            // Only rows that survive both NOT EXISTS filters are inserted, so the returned list
            // can be shorter than the request: tasks already locked, or whose assignments or
            // project are locked, are left out.
            return AquireLock(query);
        }

        /// <summary>
        /// Generates the insert query to use.
        /// </summary>
        /// <returns>The insert query to use.</returns>
        private static string GetInsertQuery()
        {
            // Joining a single string only returns it unchanged; with one lock type there is no
            // UNION. Add more queries here and each must give the same six columns in the same
            // order as @RecordLock.
            object[] sqlArgs =
            {
                String.Join(Environment.NewLine + " UNION " + Environment.NewLine, TaskLocksQuery),
            };

            // The only format placeholder in the insert template is {0}. Any literal brace added
            // to either SQL string must be doubled, or String.Format will throw.
            return String.Format(InsertLocksQuery, sqlArgs);
        }
    }
}
