namespace Albezo.BusinessServices.Repositories.ResourceRequest
{
    /// <summary>
    /// Represents a resource request fields access data transfer object.
    /// </summary>
    public class ResourceRequestFieldAccessDTO
    {
        /// <summary>
        /// Gets or sets the field.
        /// </summary>
        public string Field { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether is hidden.
        /// </summary>
        public bool Hidden { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether is read only.
        /// </summary>
        public bool ReadOnly { get; set; }
    }
}
