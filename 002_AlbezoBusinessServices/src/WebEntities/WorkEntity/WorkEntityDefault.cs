using System;

namespace Albezo.BusinessServices.WebEntities.WorkEntity
{
    /// <summary>
    /// Default work location and work code of a task assignment, task or request engagement, and
    /// whether the booking may override them. Dapper maps the default-work query columns by name.
    /// </summary>
    public class WorkEntityDefault
    {
        public Guid? WorkLocationGroupId { get; set; }
        public Guid? WorkLocationId { get; set; }
        public Guid? WorkCodeCategoryId { get; set; }
        public Guid? WorkCodeId { get; set; }
        public bool? AllowLocOverride { get; set; }
        public bool? AllowWorkCodeOverride { get; set; }
        public Guid? TaskId { get; set; }
        public Guid? ResourceId { get; set; }
        public Guid? RequestId { get; set; }
    }
}
