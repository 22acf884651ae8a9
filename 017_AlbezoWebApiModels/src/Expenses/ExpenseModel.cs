using System;
using System.Collections.Generic;
using Albezo.WebApi.Models.Attachments;
using Albezo.WebApi.Models.ConfigurableFields;
using Albezo.CommonServices;

namespace Albezo.WebApi.Models.Expenses
{
    /// <summary>
    /// Represents an Expense
    /// </summary>
    public class ExpenseModel : BaseModel
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="ExpenseModel" /> class.
        /// </summary>
        public ExpenseModel()
        {
            // ConfigurableFields starts as an empty model so a new expense never carries null
            // there, but its public setter means a caller can still replace it with null.
            // Attachments, FixedFeeInfo and the identity references get no default and stay null
            // until set. ApprovalStatus, AttachmentThreshold, AttachThresholdRate, ConvertedTotal,
            // ExpenseId, ExpenseReport and Total have internal setters, so only code in this
            // assembly can assign them; outside callers see them as read-only, and on a new
            // instance they hold the type defaults: zero for the decimals, Guid.Empty for
            // ExpenseId and null for the references. TaxAmount is nullable, so null is distinct
            // from a zero tax amount, while UnitPrice, Quantity and ExchangeRate are plain
            // decimals that default to zero when not supplied. RejectedOn and UpdatedOn are
            // nullable dates, unlike CreatedOn and ExpenseDate, which default to DateTime.MinValue
            // when unset. The work-code and work-location references are nullable identities, so
            // an expense may omit them.
            this.ConfigurableFields = new ConfigurableFieldsModel();
        }

        /// <summary>
        /// Gets the approval status
        /// </summary>
        public IdentityModel<string> ApprovalStatus { get; internal set; }

        /// <summary>
        /// Gets or sets the associated task
        /// </summary>
        public IdentityModel<Guid?> AssociatedTask { get; set; }

        /// <summary>
        /// Gets or sets the attachments
        /// </summary>
        public IList<AttachmentModel> Attachments { get; set; }

        /// <summary>
        /// Gets or sets the attachment status
        /// </summary>
        public AttachmentStatus Attachmentstatus { get; set; }

        /// <summary>
        /// Gets the attachment threshold
        /// </summary>
        public decimal AttachmentThreshold { get; internal set; }

        /// <summary>
        /// Gets or sets attachment threshold currency
        /// </summary>
        public string AttachmentThresholdCurrency { get; set; }

        /// <summary>
        /// Gets the attachment threshold rate
        /// </summary>
        public decimal AttachThresholdRate { get; internal set; }

        /// <summary>
        /// Gets or sets the billing office
        /// </summary>
        public IdentityModel<Guid> BillingOffice { get; set; }

        /// <summary>
        /// Gets or sets the booked by. This represents the Originator (BookedBy) of the expense
        /// </summary>
        public IdentityModel<Guid> BookedBy { get; set; }

        /// <summary>
        /// Gets or sets the category
        /// </summary>
        public IdentityModel<Guid> Category { get; set; }

        /// <summary>
        /// Gets or sets the cancel change reason feed id
        /// </summary>
        public Guid CCFeedId { get; set; }

        /// <summary>
        /// Gets or sets the configurable fields
        /// </summary>
        public ConfigurableFieldsModel ConfigurableFields { get; set; }

        /// <summary>
        /// Gets the converted total
        /// </summary>
        public decimal ConvertedTotal { get; internal set; }

        /// <summary>
        /// Gets or sets the created-by
        /// </summary>
        public IdentityModel<Guid> CreatedBy { get; set; }

        /// <summary>
        /// Gets or sets the created-on
        /// </summary>
        public DateTime CreatedOn { get; set; }

        /// <summary>
        /// Gets or sets the currency
        /// </summary>
        public IdentityModel<string> Currency { get; set; }

        /// <summary>
        /// Gets or sets the customer
        /// </summary>
        public IdentityModel<Guid> Customer { get; set; }

        /// <summary>
        /// Gets or sets the description
        /// </summary>
        public string Description { get; set; }

        /// <summary>
        /// Gets or sets the engagement
        /// </summary>
        public IdentityModel<Guid> Engagement { get; set; }

        /// <summary>
        /// Gets or sets the exchange rate
        /// </summary>
        public decimal ExchangeRate { get; set; }

        /// <summary>
        /// Gets or sets the expense date
        /// </summary>
        public DateTime ExpenseDate { get; set; }

        /// <summary>
        /// Gets the expense identifier
        /// </summary>
        public Guid ExpenseId { get; internal set; }

        /// <summary>
        /// Gets the expense report.
        /// </summary>
        public IdentityModel<Guid?> ExpenseReport { get; internal set; }

        /// <summary>
        /// Gets or sets the fixedfee info.
        /// </summary>
        public ExpenseFixedFeeModel FixedFeeInfo { get; set; }

        /// <summary>
        /// Gets or sets the global-workgroup
        /// </summary>
        public IdentityModel<Guid?> GlobalWorkgroup { get; set; }

        /// <summary>
        /// Gets or sets the options
        /// </summary>
        public ExpenseOptions Options { get; set; }

        /// <summary>
        /// Gets or sets the project
        /// </summary>
        public IdentityModel<Guid> Project { get; set; }

        /// <summary>
        /// Gets or sets the quantity
        /// </summary>
        public decimal Quantity { get; set; }

        /// <summary>
        /// Gets or sets the recoverable tax
        /// </summary>
        public IdentityModel<Guid?> RecoverableTax { get; set; }

        /// <summary>
        /// Gets or sets the rejected-by
        /// </summary>
        public IdentityModel<Guid?> RejectedBy { get; set; }

        /// <summary>
        /// Gets or sets the rejected-on
        /// </summary>
        public DateTime? RejectedOn { get; set; }

        /// <summary>
        /// Gets or sets the rejected reason
        /// </summary>
        public string RejectedReason { get; set; }

        /// <summary>
        /// Gets or sets the resource
        /// </summary>
        public IdentityModel<Guid> Resource { get; set; }

        /// <summary>
        /// Gets or sets the unit-price
        /// </summary>
        public decimal UnitPrice { get; set; }

        /// <summary>
        /// Gets or sets the tax Amount
        /// </summary>
        public decimal? TaxAmount { get; set; }

        /// <summary>
        /// Gets the total
        /// </summary>
        public decimal Total { get; internal set; }

        /// <summary>
        /// Gets or sets the expense type
        /// </summary>
        public IdentityModel<Guid> Type { get; set; }

        /// <summary>
        /// Gets or sets the updated-by
        /// </summary>
        public IdentityModel<Guid?> UpdatedBy { get; set; }

        /// <summary>
        /// Gets or sets the updated-on
        /// </summary>
        public DateTime? UpdatedOn { get; set; }

        /// <summary>
        /// Gets or sets the work-code (this is used for editin expenses only)
        /// </summary>
        public IdentityModel<Guid?> WorkCode { get; set; }

        /// <summary>
        /// Gets or sets the work-category (this is used for editin expenses only)
        /// </summary>
        public IdentityModel<Guid?> WorkCodeCategory { get; set; }

        /// <summary>
        /// Gets or sets the work-location (this is used for editin expenses only)
        /// </summary>
        public IdentityModel<Guid?> WorkLocation { get; set; }

        /// <summary>
        /// Gets or sets the work-location-group (this is used for editin expenses only)
        /// </summary>
        public IdentityModel<Guid?> WorkLocationGroup { get; set; }

        /// <summary>
        /// Gets or sets the workgroup
        /// </summary>
        public IdentityModel<Guid?> Workgroup { get; set; }
    }
}
