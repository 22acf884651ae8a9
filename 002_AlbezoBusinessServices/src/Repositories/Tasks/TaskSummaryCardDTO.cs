using System;

namespace Albezo.BusinessServices.Repositories.Tasks
{
    /// <summary>
    /// Task summary card read by SelectTaskSummary. Dapper maps the result columns to these
    /// properties by name.
    /// </summary>
    public class TaskSummaryCardDTO
    {
        public Guid ProjectId { get; set; }
        public string ProjectName { get; set; }
        public string Name { get; set; }
        public string TaskStatusCode { get; set; }
        public string TaskStatusDescription { get; set; }
        public DateTime PlannedStart { get; set; }
        public DateTime PlannedFinish { get; set; }
        public decimal PlannedEffort { get; set; }
        public short Duration { get; set; }
    }
}
