/*
 * Supplies the fields common to time entries: the regular and overtime amounts in hours and days,
 * the approval status and reject reason, and adjusted versions of each. It also holds the
 * resource, task, billing office and audit identities, plus the edit, certification and submission
 * flags. TaskTimeModel derives from it.
 */
using System;

namespace Albezo.WebApi.Models.TimeSheet
{
    public class TimeBaseModel : BaseModel
    {
        public string AdjustedApprovalStatus { get; set; }
        public string AdjustedDescription { get; set; }
        public decimal AdjustedOvertimeDays { get; set; }
        public decimal AdjustedOvertimeHours { get; set; }
        public decimal AdjustedRegularDays { get; set; }
        public decimal AdjustedRegularHours { get; set; }
        public string AdjustedRejectReason { get; set; }
        /// <summary>
        /// These two adjustment fields are the only ones here with internal setters; every other
        /// property can be set publicly.
        /// </summary>
        public bool AdjustmentStatus { get; internal set; }
        public string AdjustmentTimeStatus { get; internal set; }
        public string ApprovalStatus { get; set; }
        public IdentityModel<Guid?> BillingOffice { get; set; }
        public IdentityModel<Guid?> BookedBy { get; set; }
        public bool Certified { get; set; }
        public int? ClientId { get; set; }
        /// <summary>
        /// Stored next to the hour and day amounts; no conversion runs in this class.
        /// </summary>
        public decimal ConversionToDay { get; set; }
        public IdentityModel<Guid> CreatedBy { get; set; }
        public DateTime CreatedOn { get; set; }
        public bool DefaultTask { get; set; }
        public string Description { get; set; }
        public bool Editable { get; set; }
        public decimal OvertimeDays { get; set; }
        public decimal OvertimeHours { get; set; }
        public string PNDUnitType { get; set; }
        public decimal RegularDays { get; set; }
        public decimal RegularHours { get; set; }
        public string RejectReason { get; set; }
        public IdentityModel<Guid> Resource { get; set; }
        public DateTime StartTime { get; set; }
        public bool SubmittedForApproval { get; set; }
        public IdentityModel<Guid?> Task { get; set; }
        public Guid TimeId { get; set; }
        /// <summary>
        /// The updater and update time are nullable for entries that were never updated, while
        /// CreatedBy and CreatedOn always hold values.
        /// </summary>
        public IdentityModel<Guid?> Updatedby { get; set; }
        public DateTime? UpdatedOn { get; set; }
    }
}
