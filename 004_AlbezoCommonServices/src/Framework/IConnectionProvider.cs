using System.Data;
using System.Data.SqlClient;
using System.Transactions;

using Microsoft.Practices.EnterpriseLibrary.Data;

namespace Albezo.CommonServices.Framework
{
    /// <summary>
    /// Connection provider
    /// </summary>
    public interface IConnectionProvider
    {
        /// <summary>
        /// CreateTransactionScope method
        /// </summary>
        /// <param name="transactionScopeOption">The transaction scope option.</param>
        /// <param name="transactionScopeAsyncFlowOption">The transaction scope async flow option.</param>
        /// <returns>TransactionScope scope object</returns>
        TransactionScope CreateTransactionScope(TransactionScopeOption transactionScopeOption = TransactionScopeOption.Required, TransactionScopeAsyncFlowOption transactionScopeAsyncFlowOption = TransactionScopeAsyncFlowOption.Suppress);

        /// <summary>
        /// Gets a open database connection.
        /// </summary>
        /// <returns>Database connection.</returns>
        IDbConnection GetConnection();
    }
}
