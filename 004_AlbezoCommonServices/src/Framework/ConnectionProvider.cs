/*
 * Instance wrapper that passes transaction scope creation and connection opening on to the static
 * ConnectionFactory methods, so callers can depend on IConnectionProvider. Connections it returns
 * are already open.
 */
using System.Data;
using System.Transactions;

namespace Albezo.CommonServices.Framework
{
    public class ConnectionProvider : IConnectionProvider
    {
        public TransactionScope CreateTransactionScope(TransactionScopeOption transactionScopeOption = TransactionScopeOption.Required,
            TransactionScopeAsyncFlowOption transactionScopeAsyncFlowOption = TransactionScopeAsyncFlowOption.Suppress)
        {
            return ConnectionFactory.CreateTransactionScope(transactionScopeOption, transactionScopeAsyncFlowOption);
        }

        public IDbConnection GetConnection()
        {
            return ConnectionFactory.GetConnection();
        }
    }
}
