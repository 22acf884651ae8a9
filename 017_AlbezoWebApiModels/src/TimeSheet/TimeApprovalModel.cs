/*
 * Represents one time entry for approval: the approver and approver type, and the resource,
 * project, task and work context. It also holds the date, the regular and overtime amounts in
 * hours and days, the billable and read-only flags, and adjusted time as text.
 */
using System;

namespace Albezo.WebApi.Models.TimeSheet
{
    public class TimeApprovalModel : BaseModel
    {
        public IdentityModel<Guid> Approver { get; set; }
        public string ApproverType { get; set; }
        public bool Billable { get; set; }
        public IdentityModel<Guid?> Customer { get; set; }
        public DateTime Date { get; set; }
        public string Description { get; set; }
        public IdentityModel<Guid?> Engagement { get; set; }
        public IdentityModel<Guid> GlobalWorkgroup { get; set; }
        /// <summary>
        /// The hour and day amounts are nullable, so either one can be absent for an entry.
        /// </summary>
        public decimal? OverTimeDays { get; set; }
        public decimal? OverTimeHours { get; set; }
        public IdentityModel<Guid> Project { get; set; }
        public bool ReadOnly { get; set; }
        public decimal? RegularDays { get; set; }
        public decimal? RegularHours { get; set; }
        /// <summary>
        /// The resource, task, customer, engagement and code identities use Guid?, while the
        /// approver, project and both workgroups always carry a Guid.
        /// </summary>
        public IdentityModel<Guid?> Resource { get; set; }
        public IdentityModel<Guid?> Task { get; set; }
        public Guid TimeId { get; set; }
        public string Type { get; set; }
        public IdentityModel<Guid?> WorkCode { get; set; }
        public IdentityModel<Guid?> WorkCodeCategory { get; set; }
        public IdentityModel<Guid> WorkGroup { get; set; } 
        public IdentityModel<Guid?> WorkLocation { get; set; }
        public IdentityModel<Guid?> WorkLocationGroup { get; set; }
        public string AdjustedTime { get; set; }
    }
}
