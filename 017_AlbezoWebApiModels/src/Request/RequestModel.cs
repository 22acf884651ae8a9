namespace Albezo.WebApi.Models.Request
{
    #region Namespace(s) Referenced
    using System;
    using System.Collections.Generic;
    using Attachments;
    #endregion Namespace(s) Referenced

    /// <summary>
    /// Request model.
    /// </summary>
    public class RequestModel : BaseModel
    {
        /// <summary>
        /// Gets/Sets AllowHelpDeskOverride.
        /// </summary>
        public bool AllowHelpDeskOverride { get; set; }

        /// <summary>
        /// Gets/Sets Assignee.
        /// </summary>
        public IdentityModel<Guid?> Assignee { get; set; }

        /// <summary>
        /// Gets/Sets BillingType.
        /// </summary>
        public IdentityModel<int?> BillingType { get; set; }

        /// <summary>
        /// Gets/Sets Category.
        /// </summary>
        public IdentityModel<Guid?> Category { get; set; }

        /// <summary>
        /// Gets/Sets CreatedBy.
        /// </summary>
        public IdentityModel<Guid?> CreatedBy { get; set; }

        /// <summary>
        /// Gets/Sets CreatedOn.
        /// </summary>
        public DateTime CreatedOn { get; set; }

        /// <summary>
        /// Gets/Sets CreatedTimeZoneOffset.
        /// </summary>
        public decimal CreatedTimeZoneOffset { get; set; }

        /// <summary>
        /// Gets/Sets Customer.
        /// </summary>
        public IdentityModel<Guid?> Customer { get; set; }

        /// <summary>
        /// Gets/Sets DateRequired.
        /// </summary>
        public DateTime? DateRequired { get; set; }

        /// <summary>
        /// Gets/Sets Description.
        /// </summary>
        public string Description { get; set; }

        /// <summary>
        /// Gets/Sets Details.
        /// </summary>
        public string Details { get; set; }

        /// <summary>
        /// Gets/Sets EnableResourceDemandInformation.
        /// </summary>
        public bool EnableResourceDemandInformation { get; set; }

        /// <summary>
        /// Gets/Sets Engagement.
        /// </summary>
        public IdentityModel<Guid?> Engagement { get; set; }

        /// <summary>
        /// Gets/Sets EscalationHours.
        /// </summary>
        public decimal? EscalationHours { get; set; }

        /// <summary>
        /// Gets/Sets Estimates.
        /// </summary>
        public RequestEstimatesModel Estimates { get; set; }

        /// <summary>
        /// Gets/Sets ExistInRelatedEntities.
        /// </summary>
        public bool ExistInRelatedEntities { get; set; }

        /// <summary>
        /// Gets/Sets HelpDesk.
        /// </summary>
        public IdentityModel<Guid?> HelpDesk { get; set; }

        /// <summary>
        /// Gets/Sets Initiator.
        /// </summary>
        public IdentityModel<Guid?> Initiator { get; set; }

        /// <summary>
        /// Gets/Sets InvoicedQuantity.
        /// </summary>
        public decimal? InvoicedQuantity { get; set; }

        /// <summary>
        /// Gets/Sets InvoiceOrTimeExists.
        /// </summary>
        public bool InvoiceOrTimeExists { get; set; }

        /// <summary>
        /// Gets/Sets IsCreatedByContact.
        /// </summary>
        public bool IsCreatedByContact { get; set; }

        /// <summary>
        /// Gets/Sets IsInitiatorContact.
        /// </summary>
        public bool IsInitiatorContact { get; set; }

        /// <summary>
        /// Gets/Sets IsOpen.
        /// </summary>
        public bool IsOpen { get; set; }

        /// <summary>
        /// Gets/Sets IsQuantityDisabled.
        /// </summary>
        public bool IsQuantityDisabled { get; set; }

        /// <summary>
        /// Gets/Sets IsRequestTemplate.
        /// </summary>
        public bool IsRequestTemplate { get; set; }

        /// <summary>
        /// Gets/Sets IsUpdatedByContact.
        /// </summary>
        public bool IsUpdatedByContact { get; set; }

        /// <summary>
        /// Gets/Sets LoggedInUserAccess.
        /// </summary>
        public int LoggedInUserAccess { get; set; }

        /// <summary>
        /// Gets/Sets ParentRequest.
        /// </summary>
        public IdentityModel<Guid?> ParentRequest { get; set; }

        /// <summary>
        /// Gets/Sets Priority.
        /// </summary>
        public IdentityModel<Guid?> Priority { get; set; }

        /// <summary>
        /// Gets/Sets Product.
        /// </summary>
        public IdentityModel<Guid?> Product { get; set; }

        /// <summary>
        /// Gets/Sets ProductBilled.
        /// </summary>
        public bool ProductBilled { get; set; }

        /// <summary>
        /// Gets/Sets Project.
        /// </summary>
        public IdentityModel<Guid?> Project { get; set; }

        /// <summary>
        /// Gets/Sets Quantity.
        /// </summary>
        public short? Quantity { get; set; }

        /// <summary>
        /// Gets/Sets Queue.
        /// </summary>
        public IdentityModel<Guid?> Queue { get; set; }

        /// <summary>
        /// Gets/Sets Reason.
        /// </summary>
        public string Reason { get; set; }

        /// <summary>
        /// Gets/Sets ReferenceNumber.
        /// </summary>
        public string ReferenceNumber { get; set; }

        /// <summary>
        /// Gets/Sets Request.
        /// </summary>
        public IdentityModel<Guid> Request { get; set; }

        /// <summary>
        /// Gets/Sets RequestNumber.
        /// </summary>
        public string RequestNumber { get; set; }

        /// <summary>
        /// List of attached attachment objects.
        /// </summary>
        public IList<AttachmentModel> Attachments { get; set; } = new List<AttachmentModel>();

        /// <summary>
        /// Gets/Sets RequestTemplate.
        /// </summary>
        public IdentityModel<Guid?> RequestTemplate { get; set; }

        /// <summary>
        /// Gets/Sets Resolution.
        /// </summary>
        public string Resolution { get; set; }

        /// <summary>
        /// Gets/Sets ResolutionHours.
        /// </summary>
        public decimal? ResolutionHours { get; set; }

        /// <summary>
        /// Gets/Sets ResourceDemands.
        /// </summary>
        public IList<ResourceDemandModel> ResourceDemands { get; set; } = new List<ResourceDemandModel>();

        /// <summary>
        /// Gets/Sets Resource.
        /// </summary>
        public IdentityModel<Guid?> Resource { get; set; }

        /// <summary>
        /// Gets/Sets SplitBillPercent.
        /// </summary>
        public decimal? SplitBillPercent { get; set; }

        /// <summary>
        /// Gets/Sets ResponseHours.
        /// </summary>
        public decimal? ResponseHours { get; set; }

        /// <summary>
        /// Gets/Sets Responsible.
        /// </summary>
        public IdentityModel<Guid?> Responsible { get; set; }

        /// <summary>
        /// Gets/Sets ServiceLevelAgreement.
        /// </summary>
        public string ServiceLevelAgreement { get; set; }

        /// <summary>
        /// Gets/Sets ServiceLevelAgreementWarning.
        /// </summary>
        public string ServiceLevelAgreementWarning { get; set; }

        /// <summary>
        /// Gets/Sets SlaRequired.
        /// </summary>
        public bool SlaRequired { get; set; }

        /// <summary>
        /// Gets/Sets Status.
        /// </summary>
        public IdentityModel<string> Status { get; set; }

        /// <summary>
        /// Gets/Sets SubCategory.
        /// </summary>
        public IdentityModel<Guid?> SubCategory { get; set; }

        /// <summary>
        /// Gets/Sets Suspended.
        /// </summary>
        public bool Suspended { get; set; }

        /// <summary>
        /// Gets/Sets TimeEntryEnabled.
        /// </summary>
        public bool TimeEntryEnabled { get; set; }

        /// <summary>
        /// Gets/Sets TrackSla.
        /// </summary>
        public bool TrackSla { get; set; }

        /// <summary>
        /// Gets/Sets Type.
        /// </summary>
        public IdentityModel<string> Type { get; set; }

        /// <summary>
        /// Gets/Sets UpdatedBy.
        /// </summary>
        public IdentityModel<Guid?> UpdatedBy { get; set; }

        /// <summary>
        /// Gets/Sets UpdatedOn.
        /// </summary>
        public DateTime? UpdatedOn { get; set; }

        /// <summary>
        /// Gets/Sets UsedInBudget.
        /// </summary>
        public bool UsedInBudget { get; set; }

        /// <summary>
        /// Gets/Sets WorkflowStatus.
        /// </summary>
        public IdentityModel<string> WorkflowStatus { get; set; }
    }
}
