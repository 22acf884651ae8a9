/*
 * Returns an EntityAccessModel for a resource, an entity id and name, and an AccessActions value.
 */
using System;
using Albezo.WebApi.Models.EntityAccess;

namespace Albezo.BusinessServices.WebEntities.EntityAccess
{
    public interface IEntityAccessProvider
    {
        EntityAccessModel CheckAccess(Guid resourceId, Guid entityId, string entity, AccessActions action);
    }
}
