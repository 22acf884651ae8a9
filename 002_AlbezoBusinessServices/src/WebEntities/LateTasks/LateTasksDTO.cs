/*
 * Reports one task with its customer, engagement and project ids and names, comparing planned,
 * forecast and actual start and finish dates alongside hours, days, remaining work and percent
 * complete.
 */
using System;

namespace Albezo.BusinessServices.WebEntities.LateTasks
{
    public class LateTasksDTO
    {
        /// <summary>
        /// The actual values, actual dates and percent complete are nullable, so a task with no
        /// recorded progress can leave them empty. The planned, forecast and remaining fields are
        /// non-nullable value types and always carry a value.
        /// </summary>
        public decimal? ActualDays { get; set; }

        public DateTime? ActualFinish { get; set; }

        public decimal? ActualHours { get; set; }

        public DateTime? ActualStart { get; set; }

        public Guid CustomerId { get; set; }

        public string CustomerName { get; set; }

        public Guid EngagementId { get; set; }

        public string EngagementName { get; set; }

        public DateTime FirstStatus { get; set; }

        public DateTime ForecastFinish { get; set; }

        public DateTime ForecastStart { get; set; }

        public decimal? PercentComplete { get; set; }

        public decimal PlannedDays { get; set; }

        public DateTime PlannedFinish { get; set; }

        public decimal PlannedHours { get; set; }

        public DateTime PlannedStart { get; set; }

        public Guid ProjectId { get; set; }

        public string ProjectName { get; set; }

        public decimal RemainingDays { get; set; }

        public decimal RemainingHours { get; set; }

        /// <summary>
        /// StatusDate may be unset, while StatusFrequency and FirstStatus are non-nullable.
        /// </summary>
        public DateTime? StatusDate { get; set; }

        public int StatusFrequency { get; set; }

        public Guid TaskId { get; set; }

        public string TaskName { get; set; }
    }
}
