/*
 * Groups a timesheet's request, standard and task time entries into three lists made in the
 * constructor; callers add to them, since the setters are private.
 */
using System.Collections.Generic;
namespace Albezo.WebApi.Models.TimeSheet
{
    public class TimeModel : BaseModel
    {
        public TimeModel()
        {
            StandardTimes = new List<StandardTimeModel>();
            RequestTimes = new List<RequestTimeModel>();
            TaskTimes = new List<TaskTimeModel>();
        }
        public IList<RequestTimeModel> RequestTimes { get; private set; }
        public IList<StandardTimeModel> StandardTimes { get; private set; }
        public IList<TaskTimeModel> TaskTimes { get; private set; }

    }
}
