/*
 * Groups a workgroup's planned dates, duration and dirty flag with the assignments under it.
 */
using System;
using System.Collections.Generic;

namespace Albezo.BusinessServices.WebEntities.TaskDependency
{
    public class TaskDependency
    {
        /// <summary>
        /// Created once and exposed without a setter, so callers add to this list rather than
        /// replace it.
        /// </summary>
        private readonly List<AssignmentDependency> _assignments = new List<AssignmentDependency>();

        public IList<AssignmentDependency> Assignments => _assignments;

        public Int16 Duration { get; set; }
        
        public bool IsDirty { get; set; }

        public DateTime PlannedFinish { get; set; }
        

        public DateTime PlannedStart { get; set; }        
        
        public Guid WorkgroupId { get; set; }
    }
}
