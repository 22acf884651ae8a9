using System;

namespace Albezo.BusinessServices.Repositories.EntityAccess
{
    /// <summary>
    /// A resource who may edit or view an entity, as the entity access queries return it.
    /// </summary>
    public class EntityAccessResourceDTO
    {
        public Guid Id { get; set; }
        public string Name { get; set; }
    }
}
