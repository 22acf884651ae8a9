namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.Resources
{
    using System;

    /// <summary>
    /// Workgroup resource where we use to show the workgroup resource in the resouce search filter
    /// </summary>
    public class WorkgroupResourceDTO
    {
        /// <summary>
        /// Gets or sets the type
        /// </summary>
        public string CPtype { get; set; }

        /// <summary>
        /// Gets or sets the identifier
        /// </summary>
        public Guid Id { get; set; }

        /// <summary>
        /// Gets or sets the obs
        /// </summary>
        public string OBS { get; set; }

        /// <summary>
        /// Gets or sets the parent identifier
        /// </summary>
        public Guid? ParentId { get; set; }
    }
}
