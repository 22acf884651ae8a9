/*
 * Extends the time entry base with the task context of a timesheet row: customer, engagement,
 * project, booked date, work code and location selections, three time codes, and the task's
 * planned, forecast, actual and remaining figures. Fields a caller edits, such as Billable,
 * Comments, DateBooked and the code and location selections, have public setters. The task status
 * figures and flags such as FedAudit, OpenTask and TaskAssignmentLocked can be set only inside
 * this assembly.
 */
using System;

namespace Albezo.WebApi.Models.TimeSheet
{
    public class TaskTimeModel : TimeBaseModel
    {
        /// <summary>
        /// Internal setters let other assemblies read these figures without changing them; the
        /// actual values stay null when nothing is recorded.
        /// </summary>
        public decimal? ActualDays { get; internal set; }
        public DateTime? ActualFinish { get; internal set; }
        public decimal? ActualHours { get; internal set; }
        public DateTime? ActualStart { get; internal set; }
        public bool AllowTaskLocationOverride { get; set; }
        public bool AllowTaskWorkCodeOverride { get; set; }
        public bool Billable { get; set; }
        public bool ByPassLagDayCheck { get; internal set; }
        public string Comments { get; set; }
        public IdentityModel<Guid> Customer { get; set; }
        public DateTime DateBooked { get; set; }
        public IdentityModel<Guid> Engagement { get; set; }
        public bool FedAudit { get; internal set; }
        public DateTime FirstStatus { get; internal set; }
        public DateTime ForecastFinish { get; internal set; }
        public DateTime ForecastStart { get; internal set; }
        public int InvoiceStatus { get; internal set; }
        public bool OpenTask { get; internal set; }
        /// <summary>
        /// A plain decimal here, unlike the nullable PercentComplete in the task status models.
        /// </summary>
        public decimal PercentComplete { get; internal set; }
        public decimal PlannedDays { get; internal set; }
        public DateTime PlannedFinish { get; internal set; }
        public decimal PlannedHours { get; internal set; }
        public DateTime PlannedStart { get; internal set; }
        public IdentityModel<Guid> Project { get; set; }
        public IdentityModel<string> ProjectStatus { get; internal set; }
        public IdentityModel<string> ProjectType { get; internal set; }
        public decimal RemainingDays { get; internal set; }
        public decimal RemainingHours { get; internal set; }
        public string ResourceComment { get; internal set; }
        public DateTime? StatusDate { get; internal set; }
        public bool TaskAssignmentLocked { get; internal set; }
        /// <summary>
        /// Each of the three time codes is optional, so its identity takes a nullable Guid.
        /// </summary>
        public IdentityModel<Guid?> TimeCode1 { get; set; }
        public IdentityModel<Guid?> TimeCode2 { get; set; }
        public IdentityModel<Guid?> TimeCode3 { get; set; }
        public IdentityModel<Guid> WorkCode { get; set; }
        public IdentityModel<Guid> WorkCodeCategory { get; set; }
        public IdentityModel<Guid> WorkLocation { get; set; }
        public IdentityModel<Guid> WorkLocationGroup { get; set; }
    }
}
