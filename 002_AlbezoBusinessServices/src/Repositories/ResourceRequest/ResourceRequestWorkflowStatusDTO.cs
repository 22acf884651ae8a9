namespace Albezo.BusinessServices.Repositories.ResourceRequest
{
    /// <summary>
    /// Represents a resource request workflow status data transfer object.
    /// </summary>
    public class ResourceRequestWorkflowStatusDTO
    {
        /// <summary>
        /// Gets or sets the status id.
        /// </summary>
        public string StatusId { get; set; }

        /// <summary>
        /// Gets or sets the status name.
        /// </summary>
        public string StatusName { get; set; }
    }
}
