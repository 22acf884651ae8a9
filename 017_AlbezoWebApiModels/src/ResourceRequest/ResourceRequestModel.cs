/*
 * Carries one resource request as a flat data model in which each related record is an
 * IdentityModel reference. The type argument shows whether a link may be empty. Guid? references
 * such as the assigned resource, customer, project and task may be left empty. CreatedBy,
 * Initiator, ResourceRequest and Workgroup use Guid, and the two statuses are keyed by strings.
 */
namespace Albezo.WebApi.Models.ResourceRequest
{
    using System;

    public class ResourceRequestModel : BaseModel
    {
        public IdentityModel<Guid?> AssignedResource { get; set; }

        public IdentityModel<Guid?> BillingOffice { get; set; }

        public IdentityModel<Guid?> BillingRole { get; set; }

        public IdentityModel<Guid> CreatedBy { get; set; }

        public DateTime CreatedOn { get; set; }

        public IdentityModel<Guid?> Customer { get; set; }

        /// <summary>
        /// Like StartDate and the audit dates, EndDate is not nullable, so an unset value reads as
        /// DateTime.MinValue.
        /// </summary>
        public DateTime EndDate { get; set; }

        public IdentityModel<Guid?> Engagement { get; set; }

        public IdentityModel<Guid?> Function { get; set; }

        public decimal Hours { get; set; }

        public IdentityModel<Guid> Initiator { get; set; }

        public IdentityModel<Guid?> Project { get; set; }

        public IdentityModel<Guid?> RequestedResource { get; set; }

        public IdentityModel<Guid?> ResourceManager { get; set; }

        public IdentityModel<Guid> ResourceRequest { get; set; }

        public DateTime StartDate { get; set; }

        public IdentityModel<string> Status { get; set; }

        public IdentityModel<Guid?> Task { get; set; }

        public IdentityModel<Guid?> UpdatedBy { get; set; }

        public DateTime UpdatedOn { get; set; }

        public IdentityModel<string> WorkflowStatus { get; set; }

        public IdentityModel<Guid> Workgroup { get; set; }
    }
}
