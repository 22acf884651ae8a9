/*
 * ExpenseDTO is a flat bag of settable properties for one expense, covering report, project,
 * customer, approval, rejection, tax, currency, attachment and work location data, and it inherits
 * the filter fields of ExpenseDTOFilter. Seven of its properties reuse base names with other
 * types, so they hide the filter versions instead of replacing them. It holds no logic; values go
 * in and out as set.
 */
namespace Albezo.CommonServices.Shared.NameValueLists
{
    using Albezo.CommonServices;
    using System;

    /// <summary>
    /// ApprovalStatus, CustomerId, Editable, EngagementId, ExpenseReportId, ProjectId and
    /// ResourceId hide the base members, so each exists twice with separate storage; setting
    /// dto.ProjectId through an ExpenseDTO reference leaves the value read through an
    /// ExpenseDTOFilter reference at null. ApproverId and ReturnCCExpenses are not redeclared and
    /// come straight from the base.
    /// </summary>
    public class ExpenseDTO : ExpenseDTOFilter
    {
        public bool AllLocations { get; set; }

        public bool AllowExpenseLocOverride { get; set; }

        public bool AllowExpenseOverride { get; set; }

        public bool AllowNonProjectLocations { get; set; }

        public bool AllWorkCodes { get; set; }

        /// <summary>
        /// A string here, while the hidden base member of the same name is an ExpenseReportStatus
        /// value.
        /// </summary>
        public string ApprovalStatus { get; set; }

        public string ApprovalStatusDesc { get; set; }

        public Guid AssociatedTaskId { get; set; }

        public string AssociatedTaskName { get; set; }

        public bool AttachmentRequired { get; set; }

        public decimal AttachmentThreshold { get; set; }

        public int AttachStatus { get; set; }

        public string AttachThresholdCurrency { get; set; }

        public decimal AttachThresholdRate { get; set; }

        public string BaseCurrency { get; set; }

        public bool Billable { get; set; }

        public Guid BillingOfficeId { get; set; }

        public string BODescription { get; set; }

        public Guid BookedByResourceId { get; set; }

        public string BookedByResourceName { get; set; }

        public bool Capital { get; set; }

        public Guid CategoryId { get; set; }

        public Guid CCFeedId { get; set; }

        public decimal ConvertedTotal { get; set; }

        public Guid CreatedById { get; set; }

        public string CreatedByName { get; set; }

        public DateTime CreatedOn { get; set; }

        public string CurrencyCode { get; set; }

        public string CurrencyCodeName { get; set; }

        /// <summary>
        /// Non-nullable, unlike the base CustomerId, so an unset value cannot be told apart by a
        /// null check.
        /// </summary>
        public Guid CustomerId { get; set; }

        public string CustomerName { get; set; }

        public string Description { get; set; }

        public bool Editable { get; set; }

        public bool EnableCurrency { get; set; }

        public Guid EngagementId { get; set; }

        public string EngagementName { get; set; }

        public decimal ExchangeRate { get; set; }

        public string ExpenseCategory { get; set; }

        public DateTime ExpenseDate { get; set; }

        public string ExpenseDescription { get; set; }

        public Guid ExpenseId { get; set; }

        public Guid ExpenseReportId { get; set; }

        public int ExpenseReportNumber { get; set; }

        public string ExpenseType { get; set; }

        public Guid ExpenseTypeId { get; set; }

        public bool FedAudit { get; set; }

        /// <summary>
        /// The fixed fee fields are nullable, so an expense can carry none of them.
        /// </summary>
        public decimal? FFBillingAmount { get; set; }

        public DateTime? FFBillingDate { get; set; }

        public string FFDeliverable { get; set; }

        public Guid? FixedFeeId { get; set; }

        public bool FixedQuantity { get; set; }

        public bool FixedUnitCost { get; set; }

        public Guid GlobalWorkgroupId { get; set; }

        public string GlobalWorkgroupName { get; set; }

        public string Name { get; set; }

        public string ProjectFullName { get; set; }

        public Guid ProjectId { get; set; }

        public string ProjectName { get; set; }

        public decimal Quantity { get; set; }

        public string Reason { get; set; }

        public Guid RecoverableTaxId { get; set; }

        public bool ReimbursableExpense { get; set; }

        public bool Rejected { get; set; }

        /// <summary>
        /// Rejection details are nullable and can stay unset while Rejected is false.
        /// </summary>
        public Guid? RejectedById { get; set; }

        public string RejectedByName { get; set; }

        public DateTime? RejectedOn { get; set; }

        public string RejectedReason { get; set; }

        public Guid ResourceId { get; set; }

        public string ResourceName { get; set; }

        public DateTime ResourceSubmitDate { get; set; }

        public bool SubmittedForApproval { get; set; }

        public decimal TaxAmount { get; set; }

        public string TaxDescription { get; set; }

        public decimal ThresholdExpenseAmount { get; set; }

        public decimal Total { get; set; }

        public decimal UnitPrice { get; set; }

        /// <summary>
        /// Update details are nullable while the created fields are not, so an expense can exist
        /// with no update recorded.
        /// </summary>
        public Guid? UpdatedById { get; set; }

        public string UpdatedByName { get; set; }

        public DateTime? UpdatedOn { get; set; }

        public bool UseThresholdExpense { get; set; }

        public Guid WorkCodeCategoryId { get; set; }

        public string WorkCodeCategoryName { get; set; }

        public Guid WorkCodeId { get; set; }

        public string WorkCodeName { get; set; }

        public Guid WorkgroupId { get; set; }

        public string WorkgroupName { get; set; }

        public Guid WorkLocationGroupId { get; set; }

        public string WorkLocationGroupName { get; set; }

        public Guid WorkLocationId { get; set; }

        public string WorkLocationName { get; set; }
    }
}
