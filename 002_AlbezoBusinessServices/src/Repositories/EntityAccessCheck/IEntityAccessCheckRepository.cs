namespace Albezo.BusinessServices.Repositories.EntityAccessCheck
{
    using System;
    using System.Collections.Generic;
    using System.Threading.Tasks;

    /// <summary>
    /// Edit access checks for resources against one or more entities.
    /// </summary>
    public interface IEntityAccessCheckRepository
    {
        /// <summary>
        /// Checks if a resource has edit access to the specified entities along with a flag for readonly.
        /// </summary>
        /// <param name="resourceId">Current resource Id.</param>
        /// <param name="abbreviation">Abbreviation for the entity to check.</param>
        /// <param name="entityId">List of entity Ids.</param>
        /// <returns>
        /// A dictionary where the key is the combination of the entity and Id, and the value indicates
        /// if it can be edited or not.
        /// </returns>
        Task<IDictionary<(string, Guid), bool>> Check(Guid resourceId, string abbreviation, params Guid[] entityId);

        /// <summary>
        /// Checks if a resource has edit access to the specified entity.
        /// </summary>
        /// <param name="resourceId">Current resource Id.</param>
        /// <param name="entityId">Entity Id.</param>
        /// <param name="entity">Entity to check.</param>
        /// <returns>True if the resource has edit access.</returns>
        bool CheckEdit(Guid resourceId, Guid entityId, string entity);
    }
}
