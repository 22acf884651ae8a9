/*
 * Sums up a task for a card: its name, planned dates, duration, effort, project, and a status
 * identified by a string key.
 */
using System;
namespace Albezo.WebApi.Models.Task
{
    public class TaskSummaryCardModel : BaseModel
    {
        public short Duration { get; set; }
        public string Name { get; set; }
        public DateTime PlannedFinish { get; set; }
        public decimal PlannedEffort { get; set; }
        public DateTime PlannedStart { get; set; }
        public IdentityModel<Guid> Project { get; set; }
        public IdentityModel<string> TaskStatus { get; set; }
    }
}
