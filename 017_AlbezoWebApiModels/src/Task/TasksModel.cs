/*
 * Carries a batch of worksheet tasks with their planning unit and a background process ID. The
 * constructor creates the task list, and its private setter keeps it from being replaced.
 */
using Albezo.BusinessServices.Task;
using System;
using System.Collections.Generic;
namespace Albezo.WebApi.Models.Task
{
    public class TasksModel : BaseModel
    {
        public TasksModel()
        {
            Tasks = new List<TaskModel>();
        }
        public Guid BackgroundProcessId { get; set; }
        public PNDUnit PlanningUnit { get; set; }
        public IList<TaskModel> Tasks { get; private set; }
    }
}
