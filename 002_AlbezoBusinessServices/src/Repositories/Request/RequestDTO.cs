/*
 * Plain data carriers for a service request and for the tasks and contracts shown alongside it.
 * They hold no logic, only settable properties that a repository fills and callers read. Most
 * references in RequestDTO come as an id paired with a display name, number or description, so a
 * caller can show a value without a second lookup. Optional links use nullable Guid, and links
 * every row must have use plain Guid.
 */
namespace Albezo.BusinessServices.Repositories.Request
{
    using System;
    using System.Collections.Generic;

    /// <summary>
    /// Groups a task with its project and manager, its planned window and its planned hours.
    /// PlannedStart and PlannedFinish are non-nullable, so an unset value reads as
    /// DateTime.MinValue rather than null.
    /// </summary>
    public class RelatedTaskDTO
    {
        public Guid ManagerId { get; set; }
        public string ManagerName { get; set; }
        public DateTime PlannedFinish { get; set; }
        public decimal PlannedHours { get; set; }
        public DateTime PlannedStart { get; set; }
        public Guid ProjectId { get; set; }
        public string ProjectName { get; set; }
        public Guid TaskId { get; set; }
        public string TaskName { get; set; }
    }

    /// <summary>
    /// Ties a contract to its help desk and manager. StatusId is a string code paired with
    /// StatusName, not a Guid like the other ids here. CreatedOn is always present, while UpdatedOn
    /// stays null until a value is set.
    /// </summary>
    public class RelatedContractDTO
    {
        public Guid ContractId { get; set; }
        public string ContractName { get; set; }
        public DateTime CreatedOn { get; set; }
        public Guid HelpDeskId { get; set; }
        public string HelpDeskName { get; set; }
        public Guid ManagerId { get; set; }
        public string ManagerName { get; set; }
        public string StatusId { get; set; }
        public string StatusName { get; set; }
        public DateTime? UpdatedOn { get; set; }
    }

    /// <summary>
    /// Flat view of one request, with its people, categorisation, billing, cost and SLA fields side
    /// by side. ResourceDemands starts as an empty list, so a new instance can be enumerated
    /// without a null check unless a caller assigns null.
    /// </summary>
    public  class RequestDTO
    {
        public bool AllowHelpDeskOverride { get; set; }
        /// <summary>
        /// Nullable numeric billing code. BillingTypeDescription carries its readable text.
        /// </summary>
        public int? BillingType { get; set; }
        public string BillingTypeDescription { get; set; }
        public bool CanBookTime { get; set; }
        public Guid CreatedById { get; set; }
        public string CreatedByName { get; set; }
        public DateTime CreatedOn { get; set; }
        public string CreatedTimeZone { get; set; }
        public Guid CustomerId { get; set; }
        public string CustomerName { get; set; }
        public DateTime? DateRequired { get; set; }
        public string Description { get; set; }
        public string Details { get; set; }
        public bool EnableResourceDemandInformation { get; set; }
        public Guid EngagementId { get; set; }
        public string EngagementName { get; set; }
        public decimal? EscalationHours { get; set; }
        public decimal? EstimatedHours { get; set; }
        public bool ExistInRelatedEntities { get; set; }
        public decimal? ExpenseCost { get; set; }
        public string HelpDeskDescription { get; set; }
        /// <summary>
        /// Nullable here, unlike the non-nullable HelpDeskId on RelatedContractDTO, so code that
        /// copies between the two must handle null.
        /// </summary>
        public Guid? HelpDeskId { get; set; }
        public string InitiatorAlternateName { get; set; }
        public string InitiatorFullName { get; set; }
        public Guid? InitiatorId { get; set; }
        public string InitiatorName { get; set; }
        public decimal? InvoicedQuantity { get; set; }
        public bool InvoiceOrTimeExists { get; set; }
        public bool IsCreatedByContact { get; set; }
        public bool IsInitiatorContact { get; set; }
        public bool IsOpen { get; set; }
        public bool IsQuantityDisabled { get; set; }
        public bool IsUpdatedByContact { get; set; }
        public int LoggedInUserAccess { get; set; }
        public Guid? ParentRequestId { get; set; }
        public string ParentRequestNum { get; set; }
        public string PriorityDescription { get; set; }
        public Guid? PriorityId { get; set; }
        public bool ProductBilled { get; set; }
        public decimal? ProductCost { get; set; }
        public Guid? ProductId { get; set; }
        public string ProductName { get; set; }
        public string ProjectAlternateName { get; set; }
        public string ProjectFullName { get; set; }
        public Guid? ProjectId { get; set; }
        public string ProjectName { get; set; }
        /// <summary>
        /// A short, so any value beyond 32767 or below -32768 cannot be stored. Mapping a larger
        /// source number fails or overflows.
        /// </summary>
        public short? Quantity { get; set; }
        public Guid? QueueId { get; set; }
        public string QueueName { get; set; }
        public string Reason { get; set; }
        public string ReferenceNumber { get; set; }
        public string RequestCategoryDescription { get; set; }
        public Guid? RequestCategoryId { get; set; }
        public Guid RequestId { get; set; }
        public string RequestNum { get; set; }
        public string RequestSubCategoryDescription { get; set; }
        public Guid? RequestSubCategoryId { get; set; }
        public string RequestTemplateName { get; set; }
        public Guid? RequestTemplateId { get; set; }
        public string Resolution { get; set; }
        public decimal? ResolutionHours { get; set; }
        public string ResourceAlternateName { get; set; }
        public string ResourceFullName { get; set; }
        public Guid? ResourceId { get; set; }
        public string ResourceName { get; set; }
        public string ResponsibleAlternateName { get; set; }
        public string ResponsibleFullName { get; set; }
        public Guid? ResponsibleId { get; set; }
        public string ResponsibleName { get; set; }
        public decimal? ServiceCost { get; set; }
        public bool SlaRequired { get; set; }
        public decimal? SplitBillPercent { get; set; }
        public string StatusCode { get; set; }
        public string StatusDescription { get; set; }
        public bool Suspended { get; set; }
        public bool TrackSla { get; set; }
        public string TypeCode { get; set; }
        public string TypeDescription { get; set; }
        public string UpdatedByFullName { get; set; }
        public Guid? UpdatedById { get; set; }
        public string UpdatedByName { get; set; }
        /// <summary>
        /// Non-nullable like CreatedOn, so an unset value is DateTime.MinValue, not null.
        /// </summary>
        public DateTime UpdatedOn { get; set; }
        public bool UsedInBudget { get; set; }

        /// <summary>
        /// Gets or sets the collection of resource demand information.
        /// </summary>
        public IList<ResourceDemandDTO> ResourceDemands { get; set; } = new List<ResourceDemandDTO>();

    }
}
