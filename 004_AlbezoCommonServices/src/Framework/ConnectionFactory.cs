using System.Transactions;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.Extensions;

namespace Albezo.CommonServices.Framework
{
    public class ConnectionFactory
    {
        public static TransactionScope CreateTransactionScope(TransactionScopeOption transactionScopeOption = TransactionScopeOption.Required,
            TransactionScopeAsyncFlowOption transactionScopeAsyncFlowOption = TransactionScopeAsyncFlowOption.Suppress)
        {
            // Mono has no constructor taking both transaction options and an async flow option. A
            // suppressed scope carries no transaction, so its options do not matter; a suppressed
            // async flow is what the other constructors give.
            if (transactionScopeOption == TransactionScopeOption.Suppress)
            {
                return new TransactionScope(transactionScopeOption, transactionScopeAsyncFlowOption);
            }

            if (transactionScopeAsyncFlowOption == TransactionScopeAsyncFlowOption.Suppress)
            {
                return new TransactionScope(transactionScopeOption, new TransactionOptions
                {
                    IsolationLevel = IsolationLevel.ReadUncommitted,
                    Timeout = TransactionManager.MaximumTimeout
                });
            }

            // Every scope reads uncommitted data and uses the maximum timeout. Required joins any
            // ambient scope. Async flow is suppressed unless requested.
            try
            {
                return new TransactionScope(transactionScopeOption, new TransactionOptions
                {
                    IsolationLevel = IsolationLevel.ReadUncommitted,
                    Timeout = TransactionManager.MaximumTimeout
                }, transactionScopeAsyncFlowOption);
            }
            catch (System.NotImplementedException)
            {
                // Mono: its scopes with an async flow cannot complete ("Commit has already been
                // called"), so the scope keeps its options and leaves the flow suppressed.
                return new TransactionScope(transactionScopeOption, new TransactionOptions
                {
                    IsolationLevel = IsolationLevel.ReadUncommitted,
                    Timeout = TransactionManager.MaximumTimeout
                });
            }
        }

        public static System.Data.IDbConnection GetConnection()
        {
            // Returned already open and wrapped so commands get the configured timeout. The caller
            // owns it and must dispose it.
            var connection = new CpConnection(CPUtilities.CreateDatabase().CreateConnection());
            connection.Open();
            return connection;
        }
    }
}
