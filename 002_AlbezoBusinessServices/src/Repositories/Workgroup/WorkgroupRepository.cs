using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Transactions;
using Albezo.CommonServices;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Dapper;
using Microsoft.Practices.EnterpriseLibrary.Data;

namespace Albezo.BusinessServices.Repositories.Workgroup
{
    /// <summary>
    /// Rows come from both the global and the local workgroup tables; WorkgroupType tells which
    /// one.
    /// </summary>
    public class WorkgroupDTO
    {
        public bool Expanded { get; set; }

        public Guid Id { get; set; }

        public string Name { get; set; }

        public string OBS { get; set; }

        /// <summary>
        /// The level is the number of dots in OBS, for example "1.4.2" gives 2, and root codes
        /// without dots give 0.
        /// </summary>
        public short OBSLevel { get; set; }

        public bool Selected { get; set; }

        public AlbezoEntity WorkgroupType { get; set; }
    }

    /// <summary>
    /// Provides methods that are used to perform CRUD operations over Workgroup data.
    /// </summary>
    public class WorkgroupRepository : IWorkgroupRepository
    {
        #region Properties
        #region Private or Protected

        /// <summary>
        /// The connection provider.
        /// </summary>
        private readonly IConnectionProvider _connectionProvider;
        #endregion
        #endregion

        #region Fields
        #region Private or Protected

        /// <summary>
        /// Query to be executed.
        /// </summary>
        private static readonly string query = @"
SELECT GlobalWorkgroupId Id, 
       Name, 
       OBS, 
       LEN(OBS) - LEN(Replace(OBS, '.', '')) OBSLevel, 
       30 WorkgroupType  ---30 is defined in enum AlbezoEntity.GlobalWorkgroup
FROM GlobalWorkgroup WITH(NOLOCK)
WHERE Deleted = 0x0
UNION ALL
SELECT WorkgroupId Id, 
       Name, 
       OBS, 
       LEN(OBS) - LEN(Replace(OBS, '.', '')) OBSLevel, 
       31 WorkgroupType  ---31 is defined in enum AlbezoEntity.Workgroup
FROM Workgroup WITH(NOLOCK)
WHERE Deleted = 0x0
ORDER BY OBSLevel, 
         Name;
";
        #endregion
        #endregion

        #region Methods
        #region Public

        /// <summary>
        /// Initializes a new instance of the <see cref="WorkgroupRepository" /> class.
        /// </summary>
        /// <param name="connectionProvider">The connection provider.</param>
        public WorkgroupRepository(IConnectionProvider connectionProvider)
        {
            // A null provider fails here, at construction, rather than on first use.
            this._connectionProvider = connectionProvider ?? throw new ArgumentNullException(nameof(connectionProvider));
        }

        /// <summary>
        /// This method will fetch all workgroups.
        /// </summary>
        /// <returns>List of workgroups.</returns>
        public async Task<IEnumerable<WorkgroupDTO>> GetAsync(IExecutionContext executionContext)
        {
            // The context is only checked for null; it does not affect the query.
            executionContext.ArgumentIsNotNull(nameof(executionContext));

            // Suppress keeps this read out of any ambient transaction, and the enabled async flow
            // keeps the scope correct across the await.
            using (this._connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Enabled))
            {
                using (var connection = _connectionProvider.GetConnection())
                {
                    // Rows are sorted by level first and name second, so parents come before
                    // deeper levels. The WorkgroupType values 30 and 31 in the SQL must match the
                    // AlbezoEntity members.
                    return (await connection.QueryAsync<WorkgroupDTO>(query).ConfigureAwait(false)).ToList();
                }
            }
        }
        #endregion
        #endregion
    }
}
