using System;
using System.Collections.Generic;
using System.Linq;
using System.Transactions;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.CommonServices.Messaging;
using JetBrains.Annotations;
using Dapper;

namespace Albezo.BusinessServices.Repositories.ResourceScheduling
{
    public class DemandChangeListenersRepository : IDemandChangeListenersRepository, IPublisherRepository
    {
        #region Queries

#pragma warning disable SA1516 // Elements should be separated by blank line
        /// <summary>
        /// NOLOCK reads without shared locks, so rows from uncommitted worksheet sessions may be
        /// returned.
        /// </summary>
        private const string GetQuery = @"SELECT EntityId, ResourceId, IsDependency
FROM ResourceSchedulingWorksheetSessionItems WITH (NOLOCK)
WHERE EntityId IN @EntityId;";
#pragma warning restore SA1516 // Elements should be separated by blank line

        #endregion Queries

        #region Private Instance Fields/Properties

        private readonly IConnectionProvider _connectionProvider;

        #endregion Private Instance Fields/Properties

        /// <summary>Initializes a new instance of the <see cref="DemandChangeListenersRepository"/> class.</summary>
        /// <param name="connectionProvider">A connection provider for the Albezo connection.</param>
        public DemandChangeListenersRepository([NotNull] IConnectionProvider connectionProvider)
        {
            connectionProvider.ArgumentIsNotNull(nameof(connectionProvider));

            this._connectionProvider = connectionProvider;
        }

        /// <summary>Gets the ResourceSchedulingWorksheetSessionItems with the given entity ID.</summary>
        /// <param name="entityId">The entity IDs to get.</param>
        /// <returns>A set of tuples, each holding an entity ID, the corresponding resource ID and whether the item is a dependency.</returns>
        public IEnumerable<(Guid, Guid, bool)> Get(IEnumerable<Guid> entityId)
        {
            List<dynamic> demands;

            // Suppress keeps this read out of any ambient transaction, so the lookup neither
            // enlists in nor waits on the caller's transaction.
            using (this._connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
            using (var connection = this._connectionProvider.GetConnection())
            {
                // ToList materializes all rows while the connection is open, so enumeration after
                // the using blocks never touches a closed connection. Dapper expands the EntityId
                // sequence into an IN list; an empty sequence yields no rows.
                demands = connection.Query(GetQuery, new
                {
                    EntityId = entityId,
                }).ToList();
            }

            foreach (var demand in demands)
            {
                // The casts assume every row has non-null EntityId, ResourceId and IsDependency; a
                // null column value would make the cast throw while the caller enumerates.
                yield return ((Guid)demand.EntityId, (Guid)demand.ResourceId, (bool)demand.IsDependency);
            }
        }
    }
}
