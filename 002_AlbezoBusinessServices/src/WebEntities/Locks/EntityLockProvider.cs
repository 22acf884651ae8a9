/*
 * Acquires, looks up and releases record locks for one resource. Acquiring groups the requested
 * items by entity type and passes each group to the type-specific locker from the factory, then
 * joins their results. Lookup bypasses the lockers and queries the lock table directly. Releasing
 * by record ids always goes through the generic locker, while releasing by lock type uses that
 * type's own locker.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.CommonServices.Locking;
using Albezo.WebApi.Models;
using Dapper;


namespace Albezo.BusinessServices.WebEntities.Locks
{
    /// <inheritdoc cref="IEntityLockProvider.AcquireLock(Guid, IEnumerable{LockModel})"/>
    public class EntityLockProvider : IEntityLockProvider
    {

        private const string GetLockInfoByResourceId =
@"SELECT rl.RecordId,
       rl.RecordType,
       rl.Description,
       rl.CreatedBy,
       r.FullName,
       rl.CreatedOn,
       rl.LockedFrom
FROM RecordLock rl WITH (NOLOCK)
     INNER JOIN Resources r WITH (NOLOCK) ON rl.CreatedBy = r.ResourceId
WHERE rl.CreatedBy = @ResourceId AND rl.RecordId IN @ids;";


        private readonly IConnectionProvider _connectionProvider;

        private readonly IEntityLockFactory _entityLockFactory;

        /// <summary>
        /// Instance a repo using a specific connection provider
        /// </summary>
        /// <param name="connectionProvider"></param>
        /// <param name="entityLockFactory"></param>
        public EntityLockProvider(IConnectionProvider connectionProvider, IEntityLockFactory entityLockFactory)
        {
            _connectionProvider = connectionProvider;
            _entityLockFactory = entityLockFactory;
        }

        /// <inheritdoc />
        public IEnumerable<LockModel> AcquireLock(Guid resourceId, IEnumerable<LockModel> items)
        {
            items.ArgumentIsNotNull(nameof(items));
            var lockedItems = new List<LockModel>();

            // One factory call and one locker call per distinct EntityType, in order of first
            // appearance; for example, three Task items and one ProjectTeam item give two locker
            // calls. If the factory throws for a later group, locks already taken for earlier
            // groups stay in place.
            foreach (var item in items.ToLookup(x => x.EntityType, x => x))
            {
                var entityLocker = _entityLockFactory.Create(item.Key);
                // Adds whatever the locker reports as locked, which can differ from the items
                // requested.
                lockedItems.AddRange(entityLocker.AcquireLock(resourceId, item));
            }

            return lockedItems;
        }

        /// <inheritdoc />
        public IEnumerable<LockModel> GetLockInfo(Guid resourceId, IEnumerable<Guid> items)
        {
            items.ArgumentIsNotNull(nameof(items));
            // Duplicate ids are removed. An empty list returns an empty array without opening a
            // connection.
            var lockIds = items.Distinct().ToList();
            if (!lockIds.Any())
            {
                return new LockModel[0];
            }


            using(var conn = _connectionProvider.GetConnection())
            {
                // ToList runs inside the using block so every row is read before the connection is
                // disposed. The stored type strings are parsed ignoring case, and any unrecognised
                // text becomes RecordLockType.None.
                return conn.Query(GetLockInfoByResourceId, new { ResourceId = resourceId, ids = lockIds })
                    .Select(x =>
                        new LockModel
                        {
                            AcquiredFrom = Enum.TryParse(x.LockedFrom, true, out RecordLockType lockedFrom) ? lockedFrom : RecordLockType.None,
                            EntityId = x.RecordId,
                            EntityType = Enum.TryParse(x.RecordType, true, out RecordLockType LockType) ? LockType : RecordLockType.None,
                            Description = x.Description,
                            CreatedBy = new IdentityModel<Guid>
                            {
                                Id = x.CreatedBy,
                                Name = x.FullName,
                            },
                            CreatedOn = x.CreatedOn,
                        })
                        .ToList();
            }
        }

        /// <inheritdoc />
        /// <summary>
        /// Releases all type locks for a resource
        /// </summary>
        /// <param name="resourceId"></param>
        /// <param name="items"></param>
        public void ReleaseLock(Guid resourceId, IEnumerable<Guid> items)
        {
            items.ArgumentIsNotNull(nameof(items));
            // Every release by id uses the generic locker, whatever type each record was locked
            // as.
            _entityLockFactory.Create(RecordLockType.None).ReleaseLock(resourceId, items);
        }

        /// <inheritdoc />
        /// <summary>
        /// Releases a type of lock from all objects
        /// </summary>
        /// <param name="resourceId"></param>
        /// <param name="lockedFrom"></param>
        public void ReleaseLock(Guid resourceId, RecordLockType lockedFrom)
        {
            // Catches integers cast to RecordLockType that have no named member before they reach
            // the factory. The caller then gets ArgumentOutOfRangeException instead of the
            // factory's InvalidEnumArgumentException.
            if (!Enum.IsDefined(typeof(RecordLockType), lockedFrom))
            {
                throw new ArgumentOutOfRangeException(nameof(lockedFrom), lockedFrom, null);
            }

            var entityLocker = _entityLockFactory.Create(lockedFrom);
            // The same lock type chooses the locker and is also passed to it as the filter for
            // which locks to release.
            entityLocker.ReleaseLock(resourceId, lockedFrom);
        }
    }
}
