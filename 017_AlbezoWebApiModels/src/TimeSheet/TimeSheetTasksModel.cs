/*
 * Collects the items a timesheet can book against in four lists: open tasks, requests, standard
 * tasks and tasks. The constructor creates each list, and none can be replaced from outside.
 */
using System.Collections.Generic;
namespace Albezo.WebApi.Models.TimeSheet
{
    public class TimeSheetTasksModel : BaseModel
    {
        public TimeSheetTasksModel()
        {
            StandardTasks = new List<StandardTaskModel>();
            Requests = new List<RequestModel>();
            Tasks = new List<TaskModel>();
            OpenTasks = new List<OpenTaskModel>();
        }
        public IList<OpenTaskModel> OpenTasks { get; private set; }
        public IList<RequestModel> Requests { get; private set; }
        public IList<StandardTaskModel> StandardTasks { get; private set; }
        public IList<TaskModel> Tasks { get; private set; }
    }
}
