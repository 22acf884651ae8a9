/*
 * Declares creating a unit of work; the async-flow flag defaults to false.
 */
namespace Albezo.CommonServices.Framework
{
    public interface IUnitOfWorkFactory
    {
        IUnitOfWork Create(bool enableTransactionScopeAsyncFlow = false);
    }
}
