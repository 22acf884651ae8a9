using System;
using System.Transactions;

namespace Albezo.CommonServices.Framework
{
    /// <summary>
    /// Class representing unit of work implementing IUnitOfWork interface.
    /// </summary>
    public class UnitOfWork : IUnitOfWork
    {
        #region Fields

        bool _disposed;
        /// <summary>
        /// Stays false unless Commit succeeds; disposing the scope while false rolls the work back.
        /// </summary>
        bool _transactionCompleted;
        /// <summary>
        /// Null until a transaction starts; once set it is never replaced, so an instance holds at
        /// most one scope.
        /// </summary>
        TransactionScope _transactionScope;

        #endregion

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="UnitOfWork" /> class.
        /// </summary>
        /// <param name="withTransaction">Indicates whether this unit of work is part of a transaction or not. If set to <see langword="true" />; all new database connections from <see cref="ConnectionFactory" /> will be using the <see cref="TransactionScope" />.</param>
        /// <param name="enableTransactionScopeAsyncFlowOption"><see langword="true "/>, the transaction flows across thread continuations that are caused by await; <see langword="false"/>, the transaction does not flow across thread continuations that are caused by await.</param>
        public UnitOfWork(bool withTransaction = false, bool enableTransactionScopeAsyncFlowOption = false)
        {
            // When instantiation unit of work enables the transaction with the default TransactionScopeOption (which is Required). Also set the constructor parameter to true.
            if (withTransaction)
            {
                // The async flag maps to Enabled when true and to Suppress otherwise.
                _transactionScope = ConnectionFactory.CreateTransactionScope(TransactionScopeOption.Required, enableTransactionScopeAsyncFlowOption ? TransactionScopeAsyncFlowOption.Enabled : TransactionScopeAsyncFlowOption.Suppress);
            }
        }

        #endregion

        #region Public methods

        /// <summary>
        /// Dispose the instance of UnitOfWork.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            // No finalizer runs for this instance, including one added by a derived class.
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Begins the transaction with <see cref="TransactionScopeOption"/> Required.
        /// </summary>
        /// <param name="enableTransactionScopeAsyncFlow"><see langword="true "/>, the transaction flows across thread continuations that are caused by await; <see langword="false"/>, the transaction does not flow across thread continuations that are caused by await.</param>
        public void BeginTransaction(bool enableTransactionScopeAsyncFlow = false)
        {
            // Transaction should be initiated once even if this method is called multiple times.
            if (_transactionScope == null)
            {
                // Enable the transaction
                _transactionScope = ConnectionFactory.CreateTransactionScope(TransactionScopeOption.Required, enableTransactionScopeAsyncFlow ? TransactionScopeAsyncFlowOption.Enabled : TransactionScopeAsyncFlowOption.Suppress);
            }
        }

        /// <summary>
        /// Completes the transaction. If everything is fine; the transaction gets committed. If an exception occurs or if <see langword="Complete"/> is not called, the transaction automatically gets rolled back.
        /// </summary>
        public void Commit()
        {
            // Commit needs a scope from the constructor or BeginTransaction; otherwise there is
            // nothing to complete.
            if (_transactionScope == null)
            {
                throw new InvalidOperationException("Transaction does not exist.");
            }

            // A TransactionScope accepts Complete only once, so repeated Commit calls return here
            // instead of calling it again.
            if (_transactionCompleted)
            {
                return;
            }

            // Commit the changes
            _transactionScope.Complete();

            // Set only after Complete returns, so if Complete throws, the flag stays false and
            // disposal rolls the work back.
            _transactionCompleted = true;
        }

        #endregion

        #region Protected methods

        /// <summary>
        /// Disposes the transaction scope, if any. Database connections are not closed here.
        /// </summary>
        /// <param name="disposing">if set to <c>true</c> [disposing].</param>
        protected virtual void Dispose(bool disposing)
        {
            // Check if dispose has been already called.
            if (_disposed)
            {
                // Later calls do nothing, so the scope is disposed at most once.
                return;
            }

            // With false, the scope is left untouched and only the disposed flag is set.
            if (disposing)
            {
                // Dispose the transaction scope, if it is not null
                _transactionScope?.Dispose();
            }

            _disposed = true;
        }

        #endregion
    }
}
