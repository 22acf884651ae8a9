/*
 * Builds an access answer for one resource, entity and action. Only an Edit request reaches the
 * repository; every other defined action comes back not allowed.
 */
using System;
using Albezo.BusinessServices.Repositories.EntityAccessCheck;
using Albezo.WebApi.Models.EntityAccess;

namespace Albezo.BusinessServices.WebEntities.EntityAccess
{
    public class EntityAccessProvider : IEntityAccessProvider
    {
        private readonly IEntityAccessCheckRepository _entityAccessCheckRepository;

        /// <summary>
        /// Binds the dependencies.
        /// </summary>
        /// <param name="entityAccessCheckRepository">The entity access check repository.</param>
        public EntityAccessProvider(IEntityAccessCheckRepository entityAccessCheckRepository)
        {
            _entityAccessCheckRepository = entityAccessCheckRepository;
        }

        public EntityAccessModel CheckAccess(
            Guid resourceId,
            Guid entityId,
            string entity,
            AccessActions action
            )
        {
            // Rejects integers cast to AccessActions that are not named members, for example
            // (AccessActions)99, before any model is built.
            if (!Enum.IsDefined(action.GetType(), action))
            {
                throw new ArgumentOutOfRangeException("action", "action");
            }

            return new EntityAccessModel
            {
                EntityId = entityId,
                EntityType = entity,
                Action = action,
                IsAllowed = action == AccessActions.Edit && _entityAccessCheckRepository.CheckEdit(resourceId, entityId, entity)
            };
        }
    }
}
