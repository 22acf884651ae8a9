namespace Albezo.BusinessServices.Repositories.ResourceScheduling
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using Albezo.BusinessServices.ResourceScheduling;
    using Albezo.CommonServices;
    using Albezo.CommonServices.Extensions;
    using Albezo.CommonServices.Framework;
    using Dapper;

    /// <summary>
    /// Provides methods for accessing demand queues and dependency tables to determine if there is demand to be
    /// validated.
    /// </summary>
    public class DemandValidationProviderRepository : IDemandValidationProviderRepository
    {
        #region Constants
        /// <summary>
        /// Each queued row contributes its EntityType text, and every value must match a DemandType
        /// member name or the Enum.Parse below throws. UNION removes duplicates, so a type appears
        /// at most once even when several dependency tables flag it.
        /// </summary>
        private const string GetQuery = @"SELECT DISTINCT
    EntityType
FROM [~ResourceDemandItems] WITH (NOLOCK)
WHERE UserAction IN ('I', 'U')
UNION
SELECT TOP 1 'PRJ'
FROM [~RSWDependencyAssignments] WITH (NOLOCK)
WHERE Changed = 0x01
UNION
SELECT TOP 1 'PRJ'
FROM [~RSWDependencyTasks] WITH (NOLOCK)
WHERE Changed = 0x01
UNION
SELECT TOP 1 'PRT'
FROM [~RSWDependencyProjectTeams] WITH (NOLOCK)
WHERE Changed = 0x01;";
        #endregion

        private readonly IConnectionProvider _connectionProvider;

        /// <summary>
        /// Initialises am instance of <see cref="DemandValidationProviderRepository"/>.
        /// </summary>
        /// <param name="connectionProvider">Provides connections to the database.</param>
        public DemandValidationProviderRepository(IConnectionProvider connectionProvider)
        {
            // Checked before assignment so a missing provider fails at construction rather than on
            // the first query.
            connectionProvider.ArgumentIsNotNull(nameof(connectionProvider));

            this._connectionProvider = connectionProvider;
        }

        /// <summary>
        /// Based on queued demand from resources determines if there is any demand to validate (per the demand type).
        /// </summary>
        /// <param name="executionContext">Context of the resource executing the method.</param>
        /// <returns>A collection of demand types that require validation.</returns>
        /// <exception cref="ArgumentNullException">
        /// <paramref name="executionContext"/> is <c>null</c>.
        /// </exception>
        /// <exception cref="ArgumentOutOfRangeException">
        /// <see cref="IExecutionContext.ResourceId"/> is empty.
        /// </exception>
        public IEnumerable<DemandType> Get(IExecutionContext executionContext)
        {
            executionContext.ArgumentIsNotNull(nameof(executionContext));
            // An empty resource id is rejected because the query text is resolved per resource
            // before it runs.
            if (executionContext.ResourceId == Guid.Empty) throw new ArgumentOutOfRangeException(nameof(executionContext.ResourceId));

            using (this._connectionProvider.CreateTransactionScope())
            using (var connection = this._connectionProvider.GetConnection())
            {
                // ToList runs the query while the connection and transaction scope are still open;
                // returning a lazy sequence would read from a disposed connection.
                return connection.Query<string>(
                                     GetQuery.ParseQueryForTempDb(executionContext.ResourceId, AlbezoEntity.Resource, true))
                                 .Select(x => (DemandType)Enum.Parse(typeof(DemandType), x))
                                 .ToList();
            }
        }
    }
}
