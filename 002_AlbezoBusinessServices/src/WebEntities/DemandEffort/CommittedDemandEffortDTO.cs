using System;

namespace Albezo.BusinessServices.WebEntities.DemandEffort
{
    /// <summary>
    /// Represents the committed Effort for Project/Resource
    /// </summary>
    public class CommittedDemandEffortDTO
    {
        /// <summary>
        /// Gets or sets the effort.
        /// </summary>
        /// <value>
        /// The effort.
        /// </value>
        public decimal Effort { get; set; }

        /// <summary>
        /// Gets or sets the offsetdate.
        /// </summary>
        /// <value>
        /// The offsetdate.
        /// </value>
        public int OffsetDate { get; set; }

        /// <summary>
        /// Gets or sets the resourceId.
        /// </summary>
        /// <value>
        /// The resourceId.
        /// </value>
        public Guid ResourceId { get; set; }

    }
}
