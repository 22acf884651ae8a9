/*
 * Groups a task's planned dates, duration and workgroup with the dependency data of its
 * assignments.
 */
using System;
using System.Collections.Generic;
namespace Albezo.WebApi.Models.Task
{
    public class TaskDependencyModel : BaseModel
    {
        /// <summary>
        /// Each constructor replaces the list from this initializer; a constructor may assign a
        /// get-only property.
        /// </summary>
        public IList<AssignmentDependencyModel> Assignments { get; } = new List<AssignmentDependencyModel>();

        public TaskDependencyModel()
        {
            Assignments = new List<AssignmentDependencyModel>();
        }

        public TaskDependencyModel(IEnumerable<AssignmentDependencyModel> assignments)
        {
            // Copies the sequence into a new list; a null argument throws ArgumentNullException.
            Assignments = new List<AssignmentDependencyModel>(assignments);
        }

        public short Duration { get; set; }
        public bool IsDirty { get; set; }
        /// <summary>
        /// No constructor here assigns it, so it is always true.
        /// </summary>
        public bool IsPreserved { get; } = true;
        public DateTime PlannedFinish { get; set; }
        public DateTime PlannedStart { get; set; }
        public Guid WorkgroupId { get; set; }
    }
}
