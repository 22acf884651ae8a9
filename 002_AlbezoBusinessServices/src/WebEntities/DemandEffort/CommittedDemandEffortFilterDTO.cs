using System;
using System.Collections.Generic;

namespace Albezo.BusinessServices.WebEntities.DemandEffort
{
    /// <summary>
    /// Represents the committed Effort filter for Project/Resource
    /// </summary>
    public class CommittedDemandEffortFilterDTO
    {
        /// <summary>
        /// Gets or sets the projectId.
        /// </summary>
        /// <value>
        /// The projectId.
        /// </value>
        public Guid ProjectId { get; set; }

        /// <summary>
        /// Gets or sets the resourceId.
        /// </summary>
        /// <value>
        /// The resourceId.
        /// </value>
        public Guid ResourceId { get; set; }


        /// <summary>
        /// Gets or sets the resourcesIds.
        /// </summary>
        /// <value>
        /// The resourcesIds.
        /// </value>
        public IEnumerable<Guid> ResourcesIds { get; set; }
    }
}
