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
    /// Class DemandViewDataExecuterRepository.
    /// </summary>
    /// <seealso cref="IDemandViewDataExecuterRepository" />
    public class DemandViewDataExecuterRepository : IDemandViewDataExecuterRepository
    {
        /// <summary>
        /// The connection provider
        /// </summary>
        private readonly IConnectionProvider _connectionProvider;

        /// <summary>
        /// The get query
        /// </summary>
        private const string GetQuery = @"
SELECT DISTINCT EntityType
FROM [~ResourceDemandItems] WITH (NOLOCK)
ORDER BY EntityType
";

        /// <summary>
        /// Initializes a new instance of the <see cref="DemandViewDataExecuterRepository" /> class.
        /// </summary>
        /// <param name="connectionProvider">The connection provider.</param>
        public DemandViewDataExecuterRepository(IConnectionProvider connectionProvider)
        {
            connectionProvider.ArgumentIsNotNull(nameof(connectionProvider));
            _connectionProvider = connectionProvider;
        }

        /// <summary>
        /// Returns an enumerable of demand that exists in the temp tables ~ResourceDemandItems.
        /// </summary>
        /// <param name="executionContext">The execution context.</param>
        /// <returns>An enumerable of demand</returns>
        /// <exception cref="ArgumentOutOfRangeException"></exception>
        public IEnumerable<DemandType> Get(IExecutionContext executionContext)
        {
            executionContext.ArgumentIsNotNull(nameof(executionContext));
            // The working-copy tables are resolved per user, so the default Guid cannot name a
            // valid copy.
            if (executionContext.ResourceId == default(Guid))
            {
                throw new ArgumentOutOfRangeException(nameof(executionContext.ResourceId));
            }
            // Suppressing the ambient transaction keeps this read independent of any enclosing
            // transaction scope.
            using (_connectionProvider.CreateTransactionScope(System.Transactions.TransactionScopeOption.Suppress,
                System.Transactions.TransactionScopeAsyncFlowOption.Suppress))
            {
                using (var dbConnection = _connectionProvider.GetConnection())
                {
                    // ParseQueryForTempDb rewrites the query for this user's resource scheduling
                    // working copy before it runs.
                    var dtos = dbConnection.Query<string>(GetQuery.ParseQueryForTempDb(executionContext.ResourceId, AlbezoEntity.ResourceScheduling)).ToList();
                    // Rows come back sorted by EntityType and distinct; each must name a
                    // DemandType member or Enum.Parse throws, and no rows yields an empty list.
                    return dtos.Select(x => (DemandType)Enum.Parse(typeof(DemandType), x)).ToList();
                }
            }
        }

    }
}
