namespace Albezo.CommonServices.Framework
{
    /// <summary>
    /// Provides a <see cref="UnitOfWork">UnitOfWork</see> inststance when the Create method is called.
    /// </summary>
    public class UnitOfWorkFactory : IUnitOfWorkFactory
    {
        /// <summary>
        ///     Creates a <see cref="IUnitOfWork">IUnitOfWork</see> instance.
        /// </summary>
        /// <returns>
        /// A <see cref="IUnitOfWork">IUnitOfWork</see>.
        /// </returns>
        public IUnitOfWork Create(bool enableTransactionScopeAsyncFlow = false)
        {
            // Each call returns a new unit of work. The async-flow flag is passed straight through
            // and defaults to off.
            return new UnitOfWork(true, enableTransactionScopeAsyncFlow);
        }
    }
}
