using System;
using System.Collections.Generic;
using Albezo.BusinessServices.Repositories.WorkEntity;

namespace Albezo.BusinessServices.WebEntities.WorkEntity
{
    /// <summary>
    /// The work locations and work codes time can be booked against for an engagement, a project,
    /// or in general (neither id set), with the entity's work defaults when read for one entity.
    /// </summary>
    public class WorkEntity
    {
        public Guid? EngagementId { get; set; }
        public Guid? ProjectId { get; set; }
        public WorkEntityDefault Default { get; set; }
        public List<WorkLocationGroupDTO> WorkLocationGroups { get; set; } = new List<WorkLocationGroupDTO>();
        public List<WorkCodeCategoryDTO> WorkCodeCategories { get; set; } = new List<WorkCodeCategoryDTO>();
    }
}
