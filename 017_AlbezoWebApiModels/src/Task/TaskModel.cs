/*
 * A worksheet task with its list of assignments; the constructor creates the list empty, and it
 * cannot be replaced from outside.
 */
using System.Collections.Generic;
namespace Albezo.WebApi.Models.Task
{
    public class TaskModel : PPWBaseModel
    {
        public TaskModel()
        {
            Assignments = new List<TaskAssignmentModel>();
        }
        public IList<TaskAssignmentModel> Assignments { get; private set; }
    }
}
