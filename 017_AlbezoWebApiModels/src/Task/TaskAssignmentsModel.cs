/*
 * Wraps a list of TaskAssignmentModel items. The private setter means callers fill the list made
 * in the constructor instead of replacing it.
 */
using System.Collections.Generic;
namespace Albezo.WebApi.Models.Task
{
    public class TaskAssignmentsModel : BaseModel
    {
        public TaskAssignmentsModel()
        {
            TaskAssignments = new List<TaskAssignmentModel>();
        }
        public IList<TaskAssignmentModel> TaskAssignments { get; private set; }        
    }
}
