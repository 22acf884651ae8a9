/*
 * Holds one task's full status: its customer, engagement, project and task identities, and its
 * planned, forecast, actual and remaining figures in days, hours and FTE. It also carries the
 * status schedule, comments and completion flags. Every property has a public setter, and the
 * model adds FTE figures, comments, the next status date and the Completed and StatusRequired
 * flags, none of which appear in LateTasksModel.
 */
using System;
namespace Albezo.WebApi.Models.Task
{
    public class TaskStatusModel
    {
        /// <summary>
        /// The actual figures and PercentComplete are nullable, so absent actuals stay distinct
        /// from zero.
        /// </summary>
        public decimal? ActualDays { get; set; }
        public DateTime? ActualFinish { get; set; }
        public decimal? ActualFTE { get; set; }
        public decimal? ActualHours { get; set; }
        public DateTime? ActualStart {get; set;}
        public bool Completed { get; set; }
        public IdentityModel<Guid> Customer { get; set; }
        public IdentityModel<Guid> Engagement { get; set; }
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
        public IdentityModel<Guid> Project { get; set; }
        public decimal RemainingDays { get; set; }
        public decimal RemainingFTE { get; set; }
        public decimal RemainingHours { get; set; }
        public string ResourceComment { get; set; }
        /// <summary>
        /// The status identity uses a string key, unlike the Guid-keyed identities here.
        /// </summary>
        public IdentityModel<string> Status { get; set; }
        public DateTime? StatusDate { get; set; }
        public int StatusFrequency { get; set; }
        public bool StatusRequired { get; set; }
        public IdentityModel<Guid> Task { get; set; }
        public string Url { get; set; }
    }
}
