/*
 * Reports one task's status row: its customer, engagement, project and task identities, its
 * planned, forecast and actual dates, its effort in days and hours, and its status timing fields.
 */
using System;
namespace Albezo.WebApi.Models.Task
{
    public class LateTasksModel
    {
        /// <summary>
        /// Every setter is internal, so only code in this assembly can assign these values, while
        /// other assemblies can read them. The actual values are nullable, so null means no actual
        /// figure is recorded; planned and remaining values are plain decimals.
        /// </summary>
        public decimal? ActualDays { get; internal set; }
        public DateTime? ActualFinish { get; internal set; }
        public decimal? ActualHours { get; internal set; }
        public DateTime? ActualStart { get; internal set; }
        public IdentityModel<Guid> Customer { get; internal set; }
        public IdentityModel<Guid> Engagement { get; internal set; }
        public DateTime FirstStatus { get; internal set; }
        public DateTime ForecastFinish { get; internal set; }
        public DateTime ForecastStart { get; internal set; }
        /// <summary>
        /// Nullable like the actual figures, so a missing percentage stays distinct from zero.
        /// </summary>
        public decimal? PercentComplete { get; internal set; }
        public decimal PlannedDays { get; internal set; }
        public DateTime PlannedFinish { get; internal set; }
        public decimal PlannedHours { get; internal set; }
        public DateTime PlannedStart { get; internal set; }
        public IdentityModel<Guid> Project { get; internal set; }
        public decimal RemainingDays { get; internal set; }
        public decimal RemainingHours { get; internal set; }
        /// <summary>
        /// StatusDate may be null, while FirstStatus and StatusFrequency always carry values.
        /// </summary>
        public DateTime? StatusDate { get; internal set; }
        public int StatusFrequency { get; internal set; }
        public IdentityModel<Guid> Task { get; internal set; }
        public string Url { get; internal set; }
    }
}
