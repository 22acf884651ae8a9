/*
 * Flat record of one task's status and performed work, joined with the names of its project,
 * engagement and customer. Planned, forecast and remaining figures are always present, while the
 * actual values, percent complete and status date are nullable, so a task with no reported work
 * can leave them empty.
 */
using System;
namespace Albezo.BusinessServices.WebEntities.TaskStatus
{
    /// <summary>
    /// Task Status and Performed Work entity for web api.
    /// </summary>
    public class TaskStatusDTO
    {
        /// <summary>
        /// Each measure comes in days, hours and FTE, repeated below for the planned and remaining
        /// figures.
        /// </summary>
        public decimal? ActualDays { get; set; }

        public DateTime? ActualFinish { get; set; }

        public decimal? ActualFTE { get; set; }

        public decimal? ActualHours { get; set; }

        public DateTime? ActualStart { get; set; }

        public Guid CustomerId { get; set; }

        public string CustomerName { get; set; }

        public Guid EngagementId { get; set; }

        public string EngagementName { get; set; }

        /// <summary>
        /// FirstStatus and NextStatus are non-nullable, so an unset one reads as DateTime.MinValue.
        /// </summary>
        public DateTime FirstStatus { get; set; }

        public DateTime ForecastFinish { get; set; }

        public DateTime ForecastStart { get; set; }

        public string ManagerComment { get; set; }

        public DateTime NextStatus { get; set; }

        public decimal? PercentComplete { get; set; }

        public decimal PlannedDays { get; set; }

        public DateTime PlannedFinish { get; set; }

        public decimal PlannedFTE { get; set; }

        public decimal PlannedHours { get; set; }

        public DateTime PlannedStart { get; set; }

        public Guid ProjectId { get; set; }

        public string ProjectName { get; set; }

        public decimal RemainingDays { get; set; }

        public decimal RemainingFTE { get; set; }

        public decimal RemainingHours { get; set; }

        public string ResourceComment { get; set; }

        public DateTime? StatusDate { get; set; }

        /// <summary>
        /// StatusFrequency is a plain int.
        /// </summary>
        public int StatusFrequency { get; set; }

        /// <summary>
        /// StatusId is a string, unlike the Guid ids above.
        /// </summary>
        public string StatusId { get; set; }

        public string StatusName { get; set; }

        public bool StatusRequired { get; set; }

        public Guid TaskId { get; set; }

        public string TaskName { get; set; }
    }
}
