/*
 * Reports which kinds of resource-scheduling demand have pending changes, as DemandType values.
 * One UNION query returns the entity type of each demand item with user action 'I' or 'U' or
 * system action 'U'. It adds 'PRJ' when any dependency assignment or task is flagged changed, and
 * 'PRT' when any dependency project team is.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Albezo.BusinessServices.ResourceScheduling;
using Albezo.CommonServices;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Dapper;

namespace Albezo.BusinessServices.Repositories.ResourceScheduling
{
    /// <summary>
    /// Provides the demand types that have been inserted, updated or belong to a changed dependent project.
    /// </summary>
    public class DemandUpdateProviderRepository : IDemandUpdateProviderRepository
    {
        private readonly IConnectionProvider _connectionProvider;
        /// <summary>
        /// UNION removes duplicates, so each type appears at most once, and TOP 1 keeps each
        /// dependency check to one row however many rows are flagged. Example: one updated item of
        /// some type plus two changed dependency tasks yields two strings, that type and 'PRJ'.
        /// </summary>
        private const string GetQuery = @"SELECT DISTINCT
EntityType
FROM [~ResourceDemandItems] WITH (NOLOCK)
WHERE UserAction IN ('I', 'U') OR SystemAction IN ('U')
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

        public DemandUpdateProviderRepository(IConnectionProvider connectionProvider)
        {
            connectionProvider.ArgumentIsNotNull(nameof(connectionProvider));
            _connectionProvider = connectionProvider;
        }

        /// <summary>
        /// Returns an enumerable of demand that was inserted or updated.
        /// </summary>
        /// <param name="executionContext">The execution context.</param>
        public IEnumerable<DemandType> Get(IExecutionContext executionContext)
        {
            executionContext.ArgumentIsNotNull(nameof(executionContext));
            if (executionContext.ResourceId == default(Guid))
            {
                throw new ArgumentOutOfRangeException(nameof(executionContext.ResourceId));
            }
            using (_connectionProvider.CreateTransactionScope(System.Transactions.TransactionScopeOption.Suppress,
                System.Transactions.TransactionScopeAsyncFlowOption.Suppress))
            {
                using (var dbConnection = _connectionProvider.GetConnection())
                {
                    var dtos = dbConnection.Query<string>(GetQuery.ParseQueryForTempDb(executionContext.ResourceId, AlbezoEntity.ResourceScheduling)).ToList();
                    // Every returned string must match a DemandType member name, or Enum.Parse
                    // throws ArgumentException.
                    return dtos.Select(x => (DemandType)Enum.Parse(typeof(DemandType), x)).ToList();
                }
            }
        }
    }
}
