/*
 * Manages rows in the RecordLock table through Dapper for one kind of entity. The derived class
 * builds SQL that declares and fills an @Items table and the @CreatedBy, @RecordType and
 * @CreatedOn variables, usually prefixing GetInsertQuery output. AquireLock appends the status
 * query to that SQL, runs it as one batch and groups the results by parent request. The
 * ReleaseLock overloads delete only locks owned by the given resource.
 */
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.CommonServices.Locking;
using Albezo.WebApi.Models;
using Dapper;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Albezo.BusinessServices.WebEntities.Locks
{
    public partial class EntityLock : IEntityLock
    {
        private const string DeleteRecordLockByRecordId = @"DELETE RecordLock WHERE CreatedBy = @ResourceId AND RecordId IN @Ids";

        private const string DeleteRecordLockByLockedFrom =
            @"DELETE RecordLock WHERE CreatedBy = @ResourceId AND LockedFrom = @LockedFrom";

        private const string InsertQuery = @"BEGIN TRAN;
INSERT INTO dbo.RecordLock 
(RecordId,
 RecordType,
 Description,
 CreatedBy,
 CreatedOn,
 LockedFrom
)
       SELECT i.LockRequestId,
              @RecordType RecordType,
		    {0} Description,
              @CreatedBy CreatedBy,
              @CreatedOn CreatedOn,
              i.LockedFrom
       FROM @Items i {1}
       WHERE NOT EXISTS
(
    SELECT TOP 1 1
    FROM RecordLock rl WITH (UPDLOCK, HOLDLOCK)
    WHERE rl.RecordId = i.LockRequestId
);
COMMIT;";

        // ReSharper disable StringLiteralTypo
        private const string LockStatusQuery = @"SELECT i.ParentLockRequestId, 
       i.LockRequestId,
       CASE		 
           WHEN rl.RecordId IS NULL --Denied
           THEN 4
           WHEN rl.CreatedBy <> @CreatedBy --LockedByOther
           THEN 2
           WHEN rl.CreatedBy = @CreatedBy
                AND isNull(rl.LockedFrom,'') <> i.LockedFrom --LockedByMeAtOtherPlace
           THEN 3
		 WHEN rl.CreatedBy = @CreatedBy
                AND isNull(rl.LockedFrom,'') = i.LockedFrom -- LockedByMe
           THEN 1           
           ELSE 0
       END AS LockStatus,       
       rl.RecordId,
       i.RecordType,
       rl.Description,
       rl.CreatedBy CreatedById,
       r.FullName CreatedByName,
       rl.CreatedOn,
       rl.LockedFrom,
       i.IncludeDependentLocks
FROM @Items i     
     LEFT OUTER JOIN RecordLock rl WITH (NOLOCK) ON i.LockRequestId = rl.RecordId
                                                    AND rl.RecordType = i.RecordType
     LEFT OUTER JOIN Resources r WITH (NOLOCK) ON r.ResourceId = rl.CreatedBy;";

        // ReSharper restore StringLiteralTypo
        private readonly IConnectionProvider _connectionProvider;
        private readonly RecordLockType _recordType;

        protected EntityLock(IConnectionProvider connectionProvider, RecordLockType recordType)
        {
            _recordType = recordType;
            _connectionProvider = connectionProvider;
        }

        /// <summary>
        /// A null or empty items list returns before a connection is opened.
        /// </summary>
        public virtual void ReleaseLock(Guid resourceId, IEnumerable<Guid> items)
        {
            var enumerable = (items ?? new List<Guid>()).ToList();
            if (!enumerable.Any())
            {
                return;
            }

            using (var connection = _connectionProvider.GetConnection())
            {
                connection.Execute(DeleteRecordLockByRecordId,
                    new
                    {
                        ResourceId = resourceId,
                        Ids = enumerable,
                    });
            }
        }

        /// <summary>
        /// The enum name is stored as text, which is what AquireLock parses back into AcquiredFrom.
        /// </summary>
        public virtual void ReleaseLock(Guid resourceId, RecordLockType lockedFrom)
        {
            using (var connection = _connectionProvider.GetConnection())
            {
                connection.Execute(DeleteRecordLockByLockedFrom,
                    new
                    {
                        ResourceId = resourceId,
                        LockedFrom = lockedFrom.ToString(),
                    });
            }
        }

        /// <summary>
        /// This is an iterator, so the argument check and the query run only when the result is
        /// first enumerated. ToLookup reads all rows before the connection closes. No Dapper
        /// parameters are passed, so the prefix must declare every variable the batch uses.
        /// </summary>
        protected IEnumerable<LockModel> AquireLock(string query)
        {
            query.ArgumentIsNotNullOrWhiteSpace(nameof(query));

            ILookup<Guid, LockModel> result;
            using (var connection = _connectionProvider.GetConnection())
            {
#pragma warning disable S3267 // Loops should be simplified with "LINQ" expressions
                var rows = connection.Query(string.Join(string.Empty, query + LockStatusQuery));
#pragma warning restore S3267 // Loops should be simplified with "LINQ" expressions

                // Failed enum parses, including null columns, become unknown. A denied row (status
                // 4) has a null owner, so CreatedBy.Id becomes Guid.Empty and CreatedOn becomes
                // DateTime.MinValue.
                result = rows.ToLookup(x => (Guid)x.ParentLockRequestId,
                    x => new LockModel
                    {
                        AcquiredFrom =
                            Enum.TryParse(x.LockedFrom,
                                out RecordLockType recordLockType)
                                ? recordLockType
                                : RecordLockType.unknown,
                        EntityId = (Guid) x.LockRequestId,
                        EntityType =
                            Enum.TryParse(x.RecordType,
                                out recordLockType)
                                ? recordLockType
                                : RecordLockType.unknown,
                        CreatedBy = new IdentityModel<Guid>
                        {
                            Id = x.CreatedById ?? new Guid(),
                            Name = x.CreatedByName,
                        },
                        CreatedOn = x.CreatedOn ?? new DateTime(),
                        Description = x.Description,
                        Status = (LockStatus) (int) x.LockStatus,
                        IncludeDependentLocks = x.IncludeDependentLocks
                    });
            }

#pragma warning disable S3267 // Loops should be simplified with "LINQ" expressions
            foreach (var grouping in result)
            {
                // Each group needs exactly one row whose LockRequestId equals its parent id, or
                // Single throws. For example, rows (A,A), (A,B) and (A,C) give one model for A
                // with children B and C.
                var parent = grouping.Single(x => x.EntityId == grouping.Key);
                yield return new LockModel(
                        grouping.Where(x => x.EntityId != grouping.Key))
                {
                    AcquiredFrom = parent.AcquiredFrom,
                    EntityId = parent.EntityId,
                    EntityType = parent.EntityType,
                    CreatedBy = parent.CreatedBy,
                    CreatedOn = parent.CreatedOn,
                    Description = parent.Description,
                    Status = parent.Status,
                    IncludeDependentLocks = parent.IncludeDependentLocks
                };
            }
#pragma warning restore S3267 // Loops should be simplified with "LINQ" expressions
        }

        /// <summary>
        /// Both strings are pasted into the SQL text unchanged rather than bound as parameters, and
        /// each must be non-blank.
        /// </summary>
        protected string GetInsertQuery(string lockDescription, string entityJoinStatement)
        {
            lockDescription.ArgumentIsNotNullOrWhiteSpace(nameof(lockDescription));
            entityJoinStatement.ArgumentIsNotNullOrWhiteSpace(nameof(entityJoinStatement));

            return string.Format(InsertQuery, lockDescription, entityJoinStatement);
        }
    }
}
