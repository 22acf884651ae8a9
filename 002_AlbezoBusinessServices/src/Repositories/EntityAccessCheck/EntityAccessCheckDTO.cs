namespace Albezo.BusinessServices.Repositories.EntityAccessCheck
{
    using System;

    /// <summary>
    /// The access check result for an entity.
    /// </summary>
    public class EntityAccessCheckDTO
    {
        /// <summary>
        /// Gets or sets a value indicating whether the entity is accessible.
        /// </summary>
        public bool Accessible { get; set; }

        /// <summary>
        /// Gets or sets the entity ID.
        /// </summary>
        public Guid EntityId { get; set; }
    }
}
