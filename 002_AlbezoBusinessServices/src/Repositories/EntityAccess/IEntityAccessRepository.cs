namespace Albezo.BusinessServices.Repositories.EntityAccess
{
    using System.Threading.Tasks;

    using Albezo.CommonServices.Enumerations;
    using Albezo.CommonServices.Framework;

    /// <summary>
    /// Read access to the access flags a resource holds on an entity.
    /// </summary>
    public interface IEntityAccessRepository
    {
        /// <summary>
        /// Gets the resource access flags for a specific entity.
        /// </summary>
        /// <param name="executionContext">Execution context.</param>
        /// <param name="cpEntity">The type of entity.</param>
        /// <param name="entityId">The entity identifier.</param>
        /// <returns>The specific entity access.</returns>
        Task<EntityAccess> GetEntityAccessAsync(IExecutionContext executionContext, CPEntity cpEntity, System.Guid entityId);
    }
}
