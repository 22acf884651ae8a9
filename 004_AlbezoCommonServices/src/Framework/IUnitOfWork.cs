/*
 * Declares a disposable unit of work that begins a transaction and commits it.
 */
using System;

namespace Albezo.CommonServices.Framework
{
    public interface IUnitOfWork : IDisposable
    {
        void BeginTransaction(bool enableTransactionScopeAsyncFlow = false);

        void Commit();
    }
}
