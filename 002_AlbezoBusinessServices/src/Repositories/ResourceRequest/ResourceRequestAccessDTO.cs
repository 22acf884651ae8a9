namespace Albezo.BusinessServices.Repositories.ResourceRequest
{
    using System.Collections.Generic;

    /// <summary>
    /// Represents a resource request access data transfer object.
    /// </summary>
    public class ResourceRequestAccessDTO
    {
        /// <summary>
        /// Gets or sets a value indicating whether is full access.
        /// </summary>
        public bool FullAccess { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether initiator has access.
        /// </summary>
        public bool InitiatorAccess { get; set; }

        /// <summary>
        /// Gets or sets the fields.
        /// </summary>
        public IEnumerable<ResourceRequestFieldAccessDTO> Fields { get; set; }
    }
}
