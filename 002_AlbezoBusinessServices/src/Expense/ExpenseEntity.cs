/*
 * Models one expense record as a CSLA business object: registered properties, a set of nested
 * validation rules, and data-portal methods that create, fetch, insert, update and delete the row
 * through stored procedures and inline SQL. The create paths seed a new object from a customer,
 * engagement or project lookup. The fetch paths map one result row and then take a snapshot of
 * selected fields in OriginalValues. Insert and update first apply the work-location,
 * exchange-rate and tax defaults, then write inside a transaction, write an audit row for FedAudit
 * expenses built by comparing current values with the snapshot, and save child objects. Most rules
 * do nothing until both ProjectId and ResourceId are set.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Linq.Expressions;
using System.Text;
using System.Web;
using Albezo.CommonServices;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.Shared;
using Albezo.CommonServices.Shared.CommandObjects;
using Csla;
using Csla.Core;
using Csla.Rules;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.BusinessServices.Expense
{
    /// <summary>
    /// Each field is registered statically through RegisterProperty, so CSLA's field manager stores
    /// the values. Public setters go through SetProperty, while the data-access code writes with
    /// LoadProperty; in CSLA, LoadProperty does not mark the object dirty or run rules. The
    /// IMetadata contract is met by the MetaData property further down.
    /// </summary>
    [Serializable()]
    public class ExpenseEntity
        : CPBusinessBase<ExpenseEntity>, IMetadata
    {
        #region " Properties "

        /// <summary>
        /// CPRowID is the only property here with a non-public setter. Nothing in this class loads
        /// it, so it keeps the registered default of 0 unless code in the same assembly assigns it.
        /// </summary>
        public static readonly PropertyInfo<long> CPRowIDProperty = RegisterProperty<long>(p => p.CPRowID);
        public Int64 CPRowID
        {
            get { return GetProperty(CPRowIDProperty); }
            internal set { SetProperty(CPRowIDProperty, value); }
        }
        /// <summary>
        /// IdentityField pairs a key with display text. The rules and stored-procedure parameters
        /// read only .Id; the text parts come from the name columns in the create queries and in
        /// Fetch. ValidateCustomerEngagementId compares this id and EngagementId with the customer
        /// and engagement that own ProjectId.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> CustomerIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.CustomerId);
        public IdentityField<Guid> CustomerId
        {
            get { return GetProperty(CustomerIdProperty); }
            set { SetProperty(CustomerIdProperty, value); }
        }
        public static readonly PropertyInfo<IdentityField<Guid>> EngagementIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.EngagementId);
        public IdentityField<Guid> EngagementId
        {
            get { return GetProperty(EngagementIdProperty); }
            set { SetProperty(EngagementIdProperty, value); }
        }
        /// <summary>
        /// An empty ProjectId.Id, like an empty ResourceId.Id, makes most rules return at once. A
        /// fresh object with neither set gets no errors from those rules, only from ExpenseDateRule
        /// and the metadata rules.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> ProjectIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.ProjectId);
        public IdentityField<Guid> ProjectId
        {
            get { return GetProperty(ProjectIdProperty); }
            set { SetProperty(ProjectIdProperty, value); }
        }
        public static readonly PropertyInfo<IdentityField<Guid?>> AssociatedTaskIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.AssociatedTaskId);
        public IdentityField<Guid?> AssociatedTaskId
        {
            get { return GetProperty(AssociatedTaskIdProperty); }
            set { SetProperty(AssociatedTaskIdProperty, value); }
        }
        public static readonly PropertyInfo<IdentityField<Guid>> GlobalWorkgroupIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.GlobalWorkgroupId);
        public IdentityField<Guid> GlobalWorkgroupId
        {
            get { return GetProperty(GlobalWorkgroupIdProperty); }
            set { SetProperty(GlobalWorkgroupIdProperty, value); }
        }
        public static readonly PropertyInfo<IdentityField<Guid>> WorkgroupIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.WorkgroupId);
        public IdentityField<Guid> WorkgroupId
        {
            get { return GetProperty(WorkgroupIdProperty); }
            set { SetProperty(WorkgroupIdProperty, value); }
        }
        /// <summary>
        /// ResourceId is the key for the project permission, work-location and editability checks.
        /// It is also used for the resource's base-currency lookup in
        /// ValidateUseDefaultCurrencyIfEnableCurrencyDisabled and AssignedExchangeRateDefault, and
        /// is passed to checkCutoffDates by ExpenseDateRule.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> ResourceIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.ResourceId);
        public IdentityField<Guid> ResourceId
        {
            get { return GetProperty(ResourceIdProperty); }
            set { SetProperty(ResourceIdProperty, value); }
        }
        /// <summary>
        /// CategoryId and ExpenseType together select the expense defaults: fixed quantity, fixed
        /// unit cost, default currency and currency enabling. With the work location pair and
        /// ExpenseDate, they also select the tax defaults returned by GetExpenseTax.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> CategoryIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.CategoryId);
        public IdentityField<Guid> CategoryId
        {
            get { return GetProperty(CategoryIdProperty); }
            set { SetProperty(CategoryIdProperty, value); }
        }
        /// <summary>
        /// ExpenseId is the row key. The create paths set it from criteria or a fresh Guid, and
        /// Fetch reads it back. Attachments, deletion and the audit insert use it.
        /// </summary>
        public static readonly PropertyInfo<Guid> ExpenseIdProperty = RegisterProperty<Guid>(p => p.ExpenseId);
        public Guid ExpenseId
        {
            get { return GetProperty(ExpenseIdProperty); }
            set { SetProperty(ExpenseIdProperty, value); }
        }
        public static readonly PropertyInfo<Guid> CCFeedIdProperty = RegisterProperty<Guid>(p => p.CCFeedId);
        public Guid CCFeedId
        {
            get { return GetProperty(CCFeedIdProperty); }
            set { SetProperty(CCFeedIdProperty, value); }
        }
        public static readonly PropertyInfo<string> DescriptionProperty = RegisterProperty<string>(p => p.Description);
        public string Description
        {
            get { return GetProperty(DescriptionProperty); }
            set { SetProperty(DescriptionProperty, value); }
        }
        /// <summary>
        /// The project create path loads Billable from the project. Before every save,
        /// AssignedWorkLocationDefault resets it to the project value when the project does not
        /// allow an expense override.
        /// </summary>
        public static readonly PropertyInfo<bool> BillableProperty = RegisterProperty<bool>(p => p.Billable);
        public bool Billable
        {
            get { return GetProperty(BillableProperty); }
            set { SetProperty(BillableProperty, value); }
        }
        public static readonly PropertyInfo<bool> ReimbursableExpenseProperty = RegisterProperty<bool>(p => p.ReimbursableExpense);
        public bool ReimbursableExpense
        {
            get { return GetProperty(ReimbursableExpenseProperty); }
            set { SetProperty(ReimbursableExpenseProperty, value); }
        }
        /// <summary>
        /// ExpenseDate drives the cutoff check in ExpenseDateRule and is cast to DateTime for every
        /// GetExpenseTax lookup. On save its DBValue is sent, which for SmartDate is DBNull when
        /// the date is empty.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> ExpenseDateProperty = RegisterProperty<SmartDate>(p => p.ExpenseDate);
        public SmartDate ExpenseDate
        {
            get { return GetProperty(ExpenseDateProperty); }
            set { SetProperty(ExpenseDateProperty, value); }
        }
        public static readonly PropertyInfo<IdentityField<Guid>> ExpenseTypeProperty = RegisterProperty<IdentityField<Guid>>(p => p.ExpenseType);
        public IdentityField<Guid> ExpenseType
        {
            get { return GetProperty(ExpenseTypeProperty); }
            set { SetProperty(ExpenseTypeProperty, value); }
        }
        /// <summary>
        /// BookedByResourceId is the key for the CPFeatures check in ExpenseDateRule, and
        /// SaveHistory writes it as CreatedBy on audit rows. It is read from the fetch result but
        /// is not sent on insert or update.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> BookedByResourceIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.BookedByResourceId);
        public IdentityField<Guid> BookedByResourceId
        {
            get { return GetProperty(BookedByResourceIdProperty); }
            set { SetProperty(BookedByResourceIdProperty, value); }
        }
        /// <summary>
        /// Quantity times UnitPrice is the amount used by the amount and tax-threshold rules and by
        /// calTaxAmount. The rules require Quantity to be non-zero and within ±9999999.99, to equal
        /// the default when the quantity is fixed, and not to be negative together with UnitPrice.
        /// </summary>
        public static readonly PropertyInfo<decimal> QuantityProperty = RegisterProperty<decimal>(p => p.Quantity);
        public decimal Quantity
        {
            get { return GetProperty(QuantityProperty); }
            set { SetProperty(QuantityProperty, value); }
        }
        public static readonly PropertyInfo<decimal> UnitPriceProperty = RegisterProperty<decimal>(p => p.UnitPrice);
        public decimal UnitPrice
        {
            get { return GetProperty(UnitPriceProperty); }
            set { SetProperty(UnitPriceProperty, value); }
        }
        /// <summary>
        /// When tax is enabled for the category, type, location and date, this must equal the
        /// default tax id from GetExpenseTax (see ValidateTaxType). A null value fails that check.
        /// </summary>
        public static readonly PropertyInfo<Guid?> RecoverableTaxIdProperty = RegisterProperty<Guid?>(p => p.RecoverableTaxId);
        public Guid? RecoverableTaxId
        {
            get { return GetProperty(RecoverableTaxIdProperty); }
            set { SetProperty(RecoverableTaxIdProperty, value); }
        }
        /// <summary>
        /// Null means no tax was entered. On save, AssignedTaxAmountDefault replaces a null value
        /// with calTaxAmount when the tax default is auto-calculated; a non-null value is written
        /// back as it is.
        /// </summary>
        public static readonly PropertyInfo<decimal?> TaxAmountProperty = RegisterProperty<decimal?>(p => p.TaxAmount);
        public decimal? TaxAmount
        {
            get { return GetProperty(TaxAmountProperty); }
            set { SetProperty(TaxAmountProperty, value); }
        }
        /// <summary>
        /// The .Id holds the currency code. It is compared with the default and base currencies and
        /// sent as an AnsiString parameter. CreateTraceHistory compares .Text instead.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<string>> CurrencyCodeProperty = RegisterProperty<IdentityField<string>>(p => p.CurrencyCode);
        public IdentityField<string> CurrencyCode
        {
            get { return GetProperty(CurrencyCodeProperty); }
            set { SetProperty(CurrencyCodeProperty, value); }
        }
        /// <summary>
        /// ValidateExchangeRateThreshold requires the rate to be greater than zero and at most
        /// 99999999.99999999999. Saving forces it to 1 when CurrencyCode.Id equals the resource's
        /// base currency.
        /// </summary>
        public static readonly PropertyInfo<decimal> ExchangeRateProperty = RegisterProperty<decimal>(p => p.ExchangeRate);
        public decimal ExchangeRate
        {
            get { return GetProperty(ExchangeRateProperty); }
            set { SetProperty(ExchangeRateProperty, value); }
        }
        public static readonly PropertyInfo<bool> EditableProperty = RegisterProperty<bool>(p => p.Editable);
        public bool Editable
        {
            get { return GetProperty(EditableProperty); }
            set { SetProperty(EditableProperty, value); }
        }
        public static readonly PropertyInfo<bool> SubmittedForApprovalProperty = RegisterProperty<bool>(p => p.SubmittedForApproval);
        public bool SubmittedForApproval
        {
            get { return GetProperty(SubmittedForApprovalProperty); }
            set { SetProperty(SubmittedForApprovalProperty, value); }
        }
        public static readonly PropertyInfo<string> ApprovalStatusProperty = RegisterProperty<string>(p => p.ApprovalStatus);
        public string ApprovalStatus
        {
            get { return GetProperty(ApprovalStatusProperty); }
            set { SetProperty(ApprovalStatusProperty, value); }
        }
        public static readonly PropertyInfo<string> ApprovalStatusDescProperty = RegisterProperty<string>(p => p.ApprovalStatusDesc);
        public string ApprovalStatusDesc
        {
            get { return GetProperty(ApprovalStatusDescProperty); }
            set { SetProperty(ApprovalStatusDescProperty, value); }
        }
        public static readonly PropertyInfo<SmartDate> ApprovalStatusDateProperty = RegisterProperty<SmartDate>(p => p.ApprovalStatusDate);
        public SmartDate ApprovalStatusDate
        {
            get { return GetProperty(ApprovalStatusDateProperty); }
            set { SetProperty(ApprovalStatusDateProperty, value); }
        }
        public static readonly PropertyInfo<Guid?> ApproverResourceIdProperty = RegisterProperty<Guid?>(p => p.ApproverResourceId);
        public Guid? ApproverResourceId
        {
            get { return GetProperty(ApproverResourceIdProperty); }
            set { SetProperty(ApproverResourceIdProperty, value); }
        }
        public static readonly PropertyInfo<Guid?> AltProjectIDProperty = RegisterProperty<Guid?>(p => p.AltProjectID);
        public Guid? AltProjectID
        {
            get { return GetProperty(AltProjectIDProperty); }
            set { SetProperty(AltProjectIDProperty, value); }
        }
        /// <summary>
        /// The Child_Create path sets this from the parent report, and Fetch loads it from the row.
        /// Deletion does not read this property: it checks the database column to decide whether
        /// the expense belongs to a report.
        /// </summary>
        public static readonly PropertyInfo<Guid?> ExpenseReportIDProperty = RegisterProperty<Guid?>(p => p.ExpenseReportID);
        public Guid? ExpenseReportID
        {
            get { return GetProperty(ExpenseReportIDProperty); }
            set { SetProperty(ExpenseReportIDProperty, value); }
        }
        public static readonly PropertyInfo<int?> ExpenseReportNumberProperty = RegisterProperty<int?>(p => p.ExpenseReportNumber);
        public int? ExpenseReportNumber
        {
            get { return GetProperty(ExpenseReportNumberProperty); }
            set { SetProperty(ExpenseReportNumberProperty, value); }
        }
        public static readonly PropertyInfo<byte> InvoiceStatusProperty = RegisterProperty<byte>(p => p.InvoiceStatus);
        public byte InvoiceStatus
        {
            get { return GetProperty(InvoiceStatusProperty); }
            set { SetProperty(InvoiceStatusProperty, value); }
        }
        public static readonly PropertyInfo<bool> RejectedProperty = RegisterProperty<bool>(p => p.Rejected);
        public bool Rejected
        {
            get { return GetProperty(RejectedProperty); }
            set { SetProperty(RejectedProperty, value); }
        }
        public static readonly PropertyInfo<SmartDate> RejectedOnProperty = RegisterProperty<SmartDate>(p => p.RejectedOn);
        public SmartDate RejectedOn
        {
            get { return GetProperty(RejectedOnProperty); }
            set { SetProperty(RejectedOnProperty, value); }
        }
        public static readonly PropertyInfo<IdentityField<Guid?>> RejectedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.RejectedBy);
        public IdentityField<Guid?> RejectedBy
        {
            get { return GetProperty(RejectedByProperty); }
            set { SetProperty(RejectedByProperty, value); }
        }
        public static readonly PropertyInfo<string> ReasonProperty = RegisterProperty<string>(p => p.Reason);
        public string Reason
        {
            get { return GetProperty(ReasonProperty); }
            set { SetProperty(ReasonProperty, value); }
        }
        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
        public SmartDate CreatedOn
        {
            get { return GetProperty(CreatedOnProperty); }
            set { SetProperty(CreatedOnProperty, value); }
        }
        public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);
        public IdentityField<Guid> CreatedBy
        {
            get { return GetProperty(CreatedByProperty); }
            set { SetProperty(CreatedByProperty, value); }
        }
        public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
        public SmartDate UpdatedOn
        {
            get { return GetProperty(UpdatedOnProperty); }
            set { SetProperty(UpdatedOnProperty, value); }
        }
        public static readonly PropertyInfo<IdentityField<Guid?>> UpdatedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.UpdatedBy);
        public IdentityField<Guid?> UpdatedBy
        {
            get { return GetProperty(UpdatedByProperty); }
            set { SetProperty(UpdatedByProperty, value); }
        }
        public static readonly PropertyInfo<decimal?> RevTentProperty = RegisterProperty<decimal?>(p => p.RevTent);
        public decimal? RevTent
        {
            get { return GetProperty(RevTentProperty); }
            set { SetProperty(RevTentProperty, value); }
        }
        public static readonly PropertyInfo<decimal?> RevRecProperty = RegisterProperty<decimal?>(p => p.RevRec);
        public decimal? RevRec
        {
            get { return GetProperty(RevRecProperty); }
            set { SetProperty(RevRecProperty, value); }
        }
        public static readonly PropertyInfo<SmartDate> RevRecDateProperty = RegisterProperty<SmartDate>(p => p.RevRecDate);
        public SmartDate RevRecDate
        {
            get { return GetProperty(RevRecDateProperty); }
            set { SetProperty(RevRecDateProperty, value); }
        }
        public static readonly PropertyInfo<Guid> DrGLProperty = RegisterProperty<Guid>(p => p.DrGL);
        public Guid DrGL
        {
            get { return GetProperty(DrGLProperty); }
            set { SetProperty(DrGLProperty, value); }
        }
        public static readonly PropertyInfo<Guid> CrGLProperty = RegisterProperty<Guid>(p => p.CrGL);
        public Guid CrGL
        {
            get { return GetProperty(CrGLProperty); }
            set { SetProperty(CrGLProperty, value); }
        }
        public static readonly PropertyInfo<Guid?> JobCostCtrProperty = RegisterProperty<Guid?>(p => p.JobCostCtr);
        public Guid? JobCostCtr
        {
            get { return GetProperty(JobCostCtrProperty); }
            set { SetProperty(JobCostCtrProperty, value); }
        }
        public static readonly PropertyInfo<SmartDate> CTranslationDateProperty = RegisterProperty<SmartDate>(p => p.CTranslationDate);
        public SmartDate CTranslationDate
        {
            get { return GetProperty(CTranslationDateProperty); }
            set { SetProperty(CTranslationDateProperty, value); }
        }
        public static readonly PropertyInfo<Guid?> SourceCostCtrProperty = RegisterProperty<Guid?>(p => p.SourceCostCtr);
        public Guid? SourceCostCtr
        {
            get { return GetProperty(SourceCostCtrProperty); }
            set { SetProperty(SourceCostCtrProperty, value); }
        }
        public static readonly PropertyInfo<string> BatchNumberProperty = RegisterProperty<string>(p => p.BatchNumber);
        public string BatchNumber
        {
            get { return GetProperty(BatchNumberProperty); }
            set { SetProperty(BatchNumberProperty, value); }
        }
        public static readonly PropertyInfo<bool> PartialRecognizedProperty = RegisterProperty<bool>(p => p.PartialRecognized);
        public bool PartialRecognized
        {
            get { return GetProperty(PartialRecognizedProperty); }
            set { SetProperty(PartialRecognizedProperty, value); }
        }
        public static readonly PropertyInfo<bool> LockedProperty = RegisterProperty<bool>(p => p.Locked);
        public bool Locked
        {
            get { return GetProperty(LockedProperty); }
            set { SetProperty(LockedProperty, value); }
        }
        public static readonly PropertyInfo<SmartDate> DateInterfacedProperty = RegisterProperty<SmartDate>(p => p.DateInterfaced);
        public SmartDate DateInterfaced
        {
            get { return GetProperty(DateInterfacedProperty); }
            set { SetProperty(DateInterfacedProperty, value); }
        }
        public static readonly PropertyInfo<bool> TransAfterRevRecProperty = RegisterProperty<bool>(p => p.TransAfterRevRec);
        public bool TransAfterRevRec
        {
            get { return GetProperty(TransAfterRevRecProperty); }
            set { SetProperty(TransAfterRevRecProperty, value); }
        }
        public static readonly PropertyInfo<IdentityField<Guid>> WorkLocationGroupIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.WorkLocationGroupId);
        public IdentityField<Guid> WorkLocationGroupId
        {
            get { return GetProperty(WorkLocationGroupIdProperty); }
            set { SetProperty(WorkLocationGroupIdProperty, value); }
        }
        public static readonly PropertyInfo<IdentityField<Guid>> WorkLocationIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.WorkLocationId);
        public IdentityField<Guid> WorkLocationId
        {
            get { return GetProperty(WorkLocationIdProperty); }
            set { SetProperty(WorkLocationIdProperty, value); }
        }
        public static readonly PropertyInfo<IdentityField<Guid?>> WorkCodeCategoryIDProperty = RegisterProperty<IdentityField<Guid?>>(p => p.WorkCodeCategoryID);
        public IdentityField<Guid?> WorkCodeCategoryID
        {
            get { return GetProperty(WorkCodeCategoryIDProperty); }
            set { SetProperty(WorkCodeCategoryIDProperty, value); }
        }
        public static readonly PropertyInfo<IdentityField<Guid?>> WorkCodeIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.WorkCodeId);
        public IdentityField<Guid?> WorkCodeId
        {
            get { return GetProperty(WorkCodeIdProperty); }
            set { SetProperty(WorkCodeIdProperty, value); }
        }
        /// <summary>
        /// The def* fields hold the project's starting work defaults. The project create path loads
        /// the same columns into both these and the editable work fields, and Fetch reads them from
        /// separate def columns. The editable fields can therefore change while these keep the
        /// defaults.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> defWorkLocationGroupIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.defWorkLocationGroupId);
        public IdentityField<Guid> defWorkLocationGroupId
        {
            get { return GetProperty(defWorkLocationGroupIdProperty); }
            set { SetProperty(defWorkLocationGroupIdProperty, value); }
        }
        public static readonly PropertyInfo<IdentityField<Guid>> defWorkLocationIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.defWorkLocationId);
        public IdentityField<Guid> defWorkLocationId
        {
            get { return GetProperty(defWorkLocationIdProperty); }
            set { SetProperty(defWorkLocationIdProperty, value); }
        }
        public static readonly PropertyInfo<IdentityField<Guid?>> defWorkCodeCategoryIDProperty = RegisterProperty<IdentityField<Guid?>>(p => p.defWorkCodeCategoryID);
        public IdentityField<Guid?> defWorkCodeCategoryID
        {
            get { return GetProperty(defWorkCodeCategoryIDProperty); }
            set { SetProperty(defWorkCodeCategoryIDProperty, value); }
        }
        public static readonly PropertyInfo<IdentityField<Guid?>> defWorkCodeIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.defWorkCodeId);
        public IdentityField<Guid?> defWorkCodeId
        {
            get { return GetProperty(defWorkCodeIdProperty); }
            set { SetProperty(defWorkCodeIdProperty, value); }
        }
        public static readonly PropertyInfo<string> TaxDescriptionProperty = RegisterProperty<string>(p => p.TaxDescription);
        public string TaxDescription
        {
            get { return GetProperty(TaxDescriptionProperty); }
            set { SetProperty(TaxDescriptionProperty, value); }
        }
        public static readonly PropertyInfo<decimal> SplitBillPercentProperty = RegisterProperty<decimal>(p => p.SplitBillPercent);
        public decimal SplitBillPercent
        {
            get { return GetProperty(SplitBillPercentProperty); }
            set { SetProperty(SplitBillPercentProperty, value); }
        }
        public static readonly PropertyInfo<decimal> InvoicedQuantityProperty = RegisterProperty<decimal>(p => p.InvoicedQuantity);
        public decimal InvoicedQuantity
        {
            get { return GetProperty(InvoicedQuantityProperty); }
            set { SetProperty(InvoicedQuantityProperty, value); }
        }
        public static readonly PropertyInfo<bool> CapitalProperty = RegisterProperty<bool>(p => p.Capital);
        public bool Capital
        {
            get { return GetProperty(CapitalProperty); }
            set { SetProperty(CapitalProperty, value); }
        }
        public static readonly PropertyInfo<IdentityField<Guid?>> FixedFeeIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.FixedFeeId);
        public IdentityField<Guid?> FixedFeeId
        {
            get { return GetProperty(FixedFeeIdProperty); }
            set { SetProperty(FixedFeeIdProperty, value); }
        }
        public static readonly PropertyInfo<string> FFDeliverableProperty = RegisterProperty<string>(p => p.FFDeliverable);
        public string FFDeliverable
        {
            get { return GetProperty(FFDeliverableProperty); }
            set { SetProperty(FFDeliverableProperty, value); }
        }
        public static readonly PropertyInfo<decimal?> FFBillingAmountProperty = RegisterProperty<decimal?>(p => p.FFBillingAmount);
        public decimal? FFBillingAmount
        {
            get { return GetProperty(FFBillingAmountProperty); }
            set { SetProperty(FFBillingAmountProperty, value); }
        }
        public static readonly PropertyInfo<SmartDate> FFBillingDateProperty = RegisterProperty<SmartDate>(p => p.FFBillingDate);
        public SmartDate FFBillingDate
        {
            get { return GetProperty(FFBillingDateProperty); }
            set { SetProperty(FFBillingDateProperty, value); }
        }
        public static readonly PropertyInfo<bool> AllLocationsProperty = RegisterProperty<bool>(p => p.AllLocations);
        public bool AllLocations
        {
            get { return GetProperty(AllLocationsProperty); }
            set { SetProperty(AllLocationsProperty, value); }
        }
        public static readonly PropertyInfo<bool> AllWorkCodesProperty = RegisterProperty<bool>(p => p.AllWorkCodes);
        public bool AllWorkCodes
        {
            get { return GetProperty(AllWorkCodesProperty); }
            set { SetProperty(AllWorkCodesProperty, value); }
        }
        /// <summary>
        /// AssignedWorkLocationDefault does not read this property: it takes its own copy of the
        /// override flag from ExpenseCommand when deciding whether to reset Billable.
        /// </summary>
        public static readonly PropertyInfo<bool> AllowExpenseOverrideProperty = RegisterProperty<bool>(p => p.AllowExpenseOverride);
        public bool AllowExpenseOverride
        {
            get { return GetProperty(AllowExpenseOverrideProperty); }
            set { SetProperty(AllowExpenseOverrideProperty, value); }
        }
        /// <summary>
        /// This is the location-override flag copied from the project.
        /// ValidateWorkLocationAndCategory and AssignedWorkLocationDefault both take their own copy
        /// of the flag from ExpenseCommand instead of reading this field.
        /// </summary>
        public static readonly PropertyInfo<bool> AllowExpenseLocOverrideProperty = RegisterProperty<bool>(p => p.AllowExpenseLocOverride);
        public bool AllowExpenseLocOverride
        {
            get { return GetProperty(AllowExpenseLocOverrideProperty); }
            set { SetProperty(AllowExpenseLocOverrideProperty, value); }
        }
        public static readonly PropertyInfo<bool> AllowNonProjectLocationsProperty = RegisterProperty<bool>(p => p.AllowNonProjectLocations);
        public bool AllowNonProjectLocations
        {
            get { return GetProperty(AllowNonProjectLocationsProperty); }
            set { SetProperty(AllowNonProjectLocationsProperty, value); }
        }
        /// <summary>
        /// FedAudit is loaded from the engagement. When true, ValidateFedAuditMandatoryDescription
        /// requires a Description and ValidateFedAuditMandatoryReason requires a Reason on existing
        /// rows. Insert and update each also write an ExpenseAudit row.
        /// </summary>
        public static readonly PropertyInfo<bool> FedAuditProperty = RegisterProperty<bool>(p => p.FedAudit);
        public bool FedAudit
        {
            get { return GetProperty(FedAuditProperty); }
            set { SetProperty(FedAuditProperty, value); }
        }
        /// <summary>
        /// ExpenseAmount and ExpenseTotal are read from the fetch result and copied by
        /// OverrideWithCreditCardFeedData. The rules compute their own Quantity × UnitPrice instead
        /// of reading these.
        /// </summary>
        public static readonly PropertyInfo<decimal> ExpenseAmountProperty = RegisterProperty<decimal>(p => p.ExpenseAmount);
        public decimal ExpenseAmount
        {
            get { return GetProperty(ExpenseAmountProperty); }
            set { SetProperty(ExpenseAmountProperty, value); }
        }
        public static readonly PropertyInfo<decimal> ExpenseTotalProperty = RegisterProperty<decimal>(p => p.ExpenseTotal);
        public decimal ExpenseTotal
        {
            get { return GetProperty(ExpenseTotalProperty); }
            set { SetProperty(ExpenseTotalProperty, value); }
        }
        public static readonly PropertyInfo<decimal> TaxPercentageProperty = RegisterProperty<decimal>(p => p.TaxPercentage);
        public decimal TaxPercentage
        {
            get { return GetProperty(TaxPercentageProperty); }
            set { SetProperty(TaxPercentageProperty, value); }
        }
        public static readonly PropertyInfo<string> ProjectStatusProperty = RegisterProperty<string>(p => p.ProjectStatus);
        public string ProjectStatus
        {
            get { return GetProperty(ProjectStatusProperty); }
            set { SetProperty(ProjectStatusProperty, value); }
        }
        public static readonly PropertyInfo<Guid> BillingOfficeIdProperty = RegisterProperty<Guid>(p => p.BillingOfficeId);
        public Guid BillingOfficeId
        {
            get { return GetProperty(BillingOfficeIdProperty); }
            set { SetProperty(BillingOfficeIdProperty, value); }
        }
        public static readonly PropertyInfo<string> BODescriptionProperty = RegisterProperty<string>(p => p.BODescription);
        public string BODescription
        {
            get { return GetProperty(BODescriptionProperty); }
            set { SetProperty(BODescriptionProperty, value); }
        }
        public static readonly PropertyInfo<bool> FixedQuantityProperty = RegisterProperty<bool>(p => p.FixedQuantity);
        public bool FixedQuantity
        {
            get { return GetProperty(FixedQuantityProperty); }
            set { SetProperty(FixedQuantityProperty, value); }
        }
        public static readonly PropertyInfo<bool> FixedUnitCostProperty = RegisterProperty<bool>(p => p.FixedUnitCost);
        public bool FixedUnitCost
        {
            get { return GetProperty(FixedUnitCostProperty); }
            set { SetProperty(FixedUnitCostProperty, value); }
        }
        public static readonly PropertyInfo<bool> EnableCurrencyProperty = RegisterProperty<bool>(p => p.EnableCurrency);
        public bool EnableCurrency
        {
            get { return GetProperty(EnableCurrencyProperty); }
            set { SetProperty(EnableCurrencyProperty, value); }
        }
        /// <summary>
        /// When History is non-blank during an update, SaveHistory writes this text as the audit
        /// trace verbatim instead of calling CreateTraceHistory.
        /// </summary>
        public static readonly PropertyInfo<string> HistoryProperty = RegisterProperty<string>(p => p.History);
        public string History
        {
            get { return GetProperty(HistoryProperty); }
            set { SetProperty(HistoryProperty, value); }
        }
        /// <summary>
        /// Fetch loads this through Convert.ToInt16 on the raw column value, so any numeric column
        /// type whose value fits in a short is accepted.
        /// </summary>
        public static readonly PropertyInfo<short> AttachStatusProperty = RegisterProperty<short>(p => p.AttachStatus);
        public short AttachStatus
        {
            get { return GetProperty(AttachStatusProperty); }
            set { SetProperty(AttachStatusProperty, value); }
        }
        public static readonly PropertyInfo<bool> AttachmentRequiredProperty = RegisterProperty<bool>(p => p.AttachmentRequired);
        public bool AttachmentRequired
        {
            get { return GetProperty(AttachmentRequiredProperty); }
            set { SetProperty(AttachmentRequiredProperty, value); }
        }
        public static readonly PropertyInfo<decimal> AttachmentThresholdProperty = RegisterProperty<decimal>(p => p.AttachmentThreshold);
        public decimal AttachmentThreshold
        {
            get { return GetProperty(AttachmentThresholdProperty); }
            set { SetProperty(AttachmentThresholdProperty, value); }
        }
        public static readonly PropertyInfo<string> AttachThresholdCurProperty = RegisterProperty<string>(p => p.AttachThresholdCur);
        public string AttachThresholdCur
        {
            get { return GetProperty(AttachThresholdCurProperty); }
            set { SetProperty(AttachThresholdCurProperty, value); }
        }
        public static readonly PropertyInfo<decimal> AttachThresholdRateProperty = RegisterProperty<decimal>(p => p.AttachThresholdRate);
        public decimal AttachThresholdRate
        {
            get { return GetProperty(AttachThresholdRateProperty); }
            set { SetProperty(AttachThresholdRateProperty, value); }
        }
        /// <summary>
        /// This property is read-only: only Fetch sets it, rounded to 11 decimal places. For
        /// example, 1.234567890123456 is stored as 1.23456789012.
        /// </summary>
        public static readonly PropertyInfo<decimal> CalculatedExchangeRateProperty = RegisterProperty<decimal>(p => p.CalculatedExchangeRate);
        public decimal CalculatedExchangeRate
        {
            get { return GetProperty(CalculatedExchangeRateProperty); }
        }
        public static readonly PropertyInfo<decimal> CCExpenseAmountProperty = RegisterProperty<decimal>(p => p.CCExpenseAmount);
        public decimal CCExpenseAmount
        {
            get { return GetProperty(CCExpenseAmountProperty); }
            set { SetProperty(CCExpenseAmountProperty, value); }
        }
        public static readonly PropertyInfo<IdentityField<string>> CCCurrencyCodeProperty = RegisterProperty<IdentityField<string>>(p => p.CCCurrencyCode);
        public IdentityField<string> CCCurrencyCode
        {
            get { return GetProperty(CCCurrencyCodeProperty); }
            set { SetProperty(CCCurrencyCodeProperty, value); }
        }
        public static readonly PropertyInfo<decimal> CCExchangeRateProperty = RegisterProperty<decimal>(p => p.CCExchangeRate);
        public decimal CCExchangeRate
        {
            get { return GetProperty(CCExchangeRateProperty); }
            set { SetProperty(CCExchangeRateProperty, value); }
        }
        //*******************************************
        //*******************************************
        //*********** For Metadata reasons **********
        //*******************************************
        public MetaDataEntityList MetaData
        {
            get
            {
                // A new MetadataCache is created on every read and asked for the ExpenseEntity
                // entry, so this object keeps nothing between calls.
                MetadataCache metadataCacheObject = new MetadataCache();
                return metadataCacheObject.Get("ExpenseEntity");
            }
        }

        public static readonly PropertyInfo<ExpenseAttachmentEntityList> AttachmentsProperty = RegisterProperty<ExpenseAttachmentEntityList>(c => c.Attachments);
        public ExpenseAttachmentEntityList Attachments
        {
            get
            {
                // On first read, the list is fetched by the ExpenseId already in the field and
                // stored with LoadProperty, and OnPropertyChanged then notifies bindings. Later
                // reads find the field and return it without a query. ExpenseId must therefore be
                // set before the first read, because the list is never refreshed for a new key.
                if (!FieldManager.FieldExists(AttachmentsProperty))
                {
                    LoadProperty(AttachmentsProperty, ExpenseAttachmentEntityList.GetList(ReadProperty(ExpenseIdProperty)));
                    OnPropertyChanged(AttachmentsProperty);
                }
                return GetProperty(AttachmentsProperty);
            }
        }

        /// <summary>
        /// Registers the rules for this type. The key strings below and the entity name go to
        /// BusinessRulesLoaderCommand, and the page content and metadata it returns are passed to
        /// AddRules.
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();

            // This ordered list of key strings is passed unchanged to the loader. MobileList is
            // CSLA's serializable list type, so the list can cross the data portal inside the
            // command.
            var workLocationGroupNames = new MobileList<string>();

            workLocationGroupNames.Add("99999");
            workLocationGroupNames.Add("99998");
            workLocationGroupNames.Add("90898");
            workLocationGroupNames.Add("64354");
            workLocationGroupNames.Add("75000");
            workLocationGroupNames.Add("74115");
            workLocationGroupNames.Add("64447");
            workLocationGroupNames.Add("63231");
            workLocationGroupNames.Add("63724");
            workLocationGroupNames.Add("62400");
            workLocationGroupNames.Add("73939");
            workLocationGroupNames.Add("90800");
            workLocationGroupNames.Add("62401");
            workLocationGroupNames.Add("75321");
            workLocationGroupNames.Add("90801");
            workLocationGroupNames.Add("62482");
            workLocationGroupNames.Add("62402");
            workLocationGroupNames.Add("62403");
            workLocationGroupNames.Add("62404");
            workLocationGroupNames.Add("62405");
            workLocationGroupNames.Add("62406");
            workLocationGroupNames.Add("62407");
            workLocationGroupNames.Add("62415");
            workLocationGroupNames.Add("62416");
            workLocationGroupNames.Add("73217");
            workLocationGroupNames.Add("70284");
            workLocationGroupNames.Add("62385");
            workLocationGroupNames.Add("62386");
            workLocationGroupNames.Add("62382");
            workLocationGroupNames.Add("62387");
            workLocationGroupNames.Add("62388");
            workLocationGroupNames.Add("62389");
            workLocationGroupNames.Add("62390");
            workLocationGroupNames.Add("62391");
            workLocationGroupNames.Add("73221");
            workLocationGroupNames.Add("63265");
            workLocationGroupNames.Add("92319");
            workLocationGroupNames.Add("62394");
            workLocationGroupNames.Add("70170");
            workLocationGroupNames.Add("62396");
            workLocationGroupNames.Add("62397");
            workLocationGroupNames.Add("62413");
            workLocationGroupNames.Add("62410");
            workLocationGroupNames.Add("92883");
            workLocationGroupNames.Add("92884");
            workLocationGroupNames.Add("75055");
            workLocationGroupNames.Add("90804");
            workLocationGroupNames.Add("90805");
            workLocationGroupNames.Add("74114");
            workLocationGroupNames.Add("70420");
            workLocationGroupNames.Add("92907");
            workLocationGroupNames.Add("92580");
            workLocationGroupNames.Add("92009");
            workLocationGroupNames.Add("62384");
            workLocationGroupNames.Add("62408");
            workLocationGroupNames.Add("91158");
            workLocationGroupNames.Add("79153");
            workLocationGroupNames.Add("93053");
            workLocationGroupNames.Add("93187");
            workLocationGroupNames.Add("93189");
            workLocationGroupNames.Add("93580");
            workLocationGroupNames.Add("93581");
            workLocationGroupNames.Add("93582");
            workLocationGroupNames.Add("93583");
            workLocationGroupNames.Add("93584");
            workLocationGroupNames.Add("93585");
            workLocationGroupNames.Add("93586");
            workLocationGroupNames.Add("93587");
            workLocationGroupNames.Add("93588");
            workLocationGroupNames.Add("93589");
            workLocationGroupNames.Add("93590");
            workLocationGroupNames.Add("93591");
            workLocationGroupNames.Add("94574");
            workLocationGroupNames.Add("94575");
            workLocationGroupNames.Add("94576");
            workLocationGroupNames.Add("94577");
            workLocationGroupNames.Add("94578");
            workLocationGroupNames.Add("94579");
            workLocationGroupNames.Add("94580");
            workLocationGroupNames.Add("95733");
            workLocationGroupNames.Add("95734");
            workLocationGroupNames.Add("95850");
            workLocationGroupNames.Add("93353");
            workLocationGroupNames.Add("62420");
            workLocationGroupNames.Add("62421");
            workLocationGroupNames.Add("62422");
            workLocationGroupNames.Add("96488");
            workLocationGroupNames.Add("96489");
            workLocationGroupNames.Add("96950");
            workLocationGroupNames.Add("97035");
            workLocationGroupNames.Add("97676");
            workLocationGroupNames.Add("80279");
            workLocationGroupNames.Add("97822");
            workLocationGroupNames.Add("97823");
            workLocationGroupNames.Add("97872");
            workLocationGroupNames.Add("98307");
            workLocationGroupNames.Add("78195");
            workLocationGroupNames.Add("90898");
            workLocationGroupNames.Add("92885");
            workLocationGroupNames.Add("92886");
            workLocationGroupNames.Add("92887");
            workLocationGroupNames.Add("92888");
            workLocationGroupNames.Add("92889");
            workLocationGroupNames.Add("92890");
            workLocationGroupNames.Add("92891");
            workLocationGroupNames.Add("92892");
            workLocationGroupNames.Add("92893");
            workLocationGroupNames.Add("92894");
            workLocationGroupNames.Add("93102");
            workLocationGroupNames.Add("92130");
            workLocationGroupNames.Add("92131");
            workLocationGroupNames.Add("92895");
            workLocationGroupNames.Add("92896");
            workLocationGroupNames.Add("92897");
            workLocationGroupNames.Add("92898");
            workLocationGroupNames.Add("92899");
            workLocationGroupNames.Add("99937");
            workLocationGroupNames.Add("99938");
            workLocationGroupNames.Add("64230");
            workLocationGroupNames.Add("95521");
            workLocationGroupNames.Add("71027");
            workLocationGroupNames.Add("71028");
            workLocationGroupNames.Add("71029");

            // One call returns both the page-content strings and the metadata for ExpenseEntity.
            BusinessRulesLoaderCommand result = BusinessRulesLoaderCommand.Execute(workLocationGroupNames, "ExpenseEntity");


            AddRules(result.PageContent, result.MetaData);
        }

        /// <summary>
        /// Metadata-driven rules are added first. If the page content is null, the method stops
        /// there and none of the coded rules below are registered. Each coded rule is built with a
        /// null primary property, an empty caption and a negative number as its api error code.
        /// </summary>
        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            // Add the custom business Rule From database
            if (metaData != null)
            {
                metaData.AddMetaDataRules(BusinessRules, FieldManager);
            }

            // A null PageContent leaves the object with the metadata rules only, so every cutoff,
            // threshold, tax and currency check below is absent.
            if (pc == null) { return; }

            // ExpenseDateRule drops the fieldCaption argument and passes string.Empty to its base
            // for both text parameters.
            BusinessRules.AddRule(new ExpenseDateRule(null, string.Empty, -1554));

            BusinessRules.AddRule(new ValidateCanCreateExpenseAgainstProject(null, string.Empty, -1540));

            BusinessRules.AddRule(new ValidateWorkLocationAndCategory(null, string.Empty, -13));
            BusinessRules.AddRule(new ValidateCustomerEngagementId(null, string.Empty, -13));

            BusinessRules.AddRule(new ValidateIsExpenseEditable(null, string.Empty, -1503));

            BusinessRules.AddRule(new ValidateNegativeEntryUnitPriceQuantity(null, string.Empty, -1556));

            //FedAudit Validation
            BusinessRules.AddRule(new ValidateFedAuditMandatoryDescription(null, string.Empty, -1517));
            BusinessRules.AddRule(new ValidateFedAuditMandatoryReason(null, string.Empty, -1518));

            //*******************************************
            //**** Start Threshold Validations ********
            //*******************************************
            BusinessRules.AddRule(new ValidatePriceThreshold(null, string.Empty, -1518));
            BusinessRules.AddRule(new ValidateQuantityThreshold(null, string.Empty, -1513));
            BusinessRules.AddRule(new ValidateExchangeRateThreshold(null, string.Empty, -1516));
            BusinessRules.AddRule(new ValidateAmountThreshold(null, string.Empty, -1529));
            //*******************************************
            // *****************************
            //**** Start Tax Validations ********
            //*******************************************
            BusinessRules.AddRule(new ValidateTaxType(null, string.Empty, -1560));
            BusinessRules.AddRule(new ValidateTaxAmountThreshold(null, string.Empty, -1532));
            BusinessRules.AddRule(new ValidateTaxAmountEditable(null, string.Empty, -1528));
            //*******************************************
            //****Start Enabling and Override Flags Validations ********
            //*******************************************
            BusinessRules.AddRule(new ValidateUseDefaultCurrencyIfEnableCurrencyDisabled(null, string.Empty, -1549));
            BusinessRules.AddRule(new ValidateFixedQuantityNotEditable(null, string.Empty, -1558));
            BusinessRules.AddRule(new ValidateUnitCostNotEditable(null, string.Empty, -1559));
            //*******************************************
        }

        #endregion

        #region " Business Rules "

        /// <summary>
        /// Rejects the expense date when checkCutoffDates reports zero for the flag that matches
        /// the object's state. New objects are checked against CreateRecord; deleted and existing
        /// objects are checked against EditRecord.
        /// </summary>
        class ExpenseDateRule
            : CPBusinessRule
        {
            public ExpenseDateRule(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, string.Empty, string.Empty, apiErrorCode)
            {
            }

            protected override void Execute(IRuleContext context)
            {
                var target = (ExpenseEntity)context.Target;
                var result = true;
                var moduleId = string.Empty;

                // The check runs only when CheckFeature returns false for the BookedByResourceId
                // key; a true result skips the whole rule.
                var currentFeatureDisabled = CPFeatures.CheckFeature(target.BookedByResourceId.Id.ToString(), "PPP", false, true);
                if (!currentFeatureDisabled)
                {
                    // An empty ExpenseDate is not checked. This avoids passing an empty date
                    // string to DateTime.Parse inside checkCutoffDates.
                    if (!target.ExpenseDate.IsEmpty)
                    {
                        // Each state has its own message key. Example: for a new expense, a row
                        // with CreateRecord 0 fails whatever EditRecord holds. When the procedure
                        // returns no row, both flags default to 1 and the rule passes.
                        if (target.IsNew)
                        {
                            // The ids and date are turned into strings here and parsed back inside
                            // checkCutoffDates, so the date string must parse with DateTime.Parse
                            // under the current culture.
                            if (checkCutoffDates(target.BillingOfficeId.ToString(), target.ResourceId.Id.ToString(), "E", target.ExpenseDate.ToString()).CreateRecord == 0)
                            {
                                moduleId = "71027";
                                result = false;
                            }
                        }
                        else if (target.IsDeleted)
                        {
                            if (checkCutoffDates(target.BillingOfficeId.ToString(), target.ResourceId.Id.ToString(), "E", target.ExpenseDate.ToString()).EditRecord == 0)
                            {
                                moduleId = "71029";
                                result = false;
                            }
                        }
                        else
                        {
                            if (checkCutoffDates(target.BillingOfficeId.ToString(), target.ResourceId.Id.ToString(), "E", target.ExpenseDate.ToString()).EditRecord == 0)
                            {
                                moduleId = "71028";
                                result = false;
                            }
                        }

                        // The message text is looked up only on failure, keyed by the moduleId
                        // chosen in the branch above.
                        if (!result)
                        {
                            PageContentNameValueList pageContentValue =
                                                PageContentNameValueList.GetStrings(new[] { moduleId });

                            var description = pageContentValue.GetPageContentValue(moduleId);

                            // Add value to context result list
                            context.AddErrorResult(description);
                        }
                    }
                }
            }
        }



        /// <summary>
        /// For new expenses only, asks ExpenseCommand whether the resource may book against the
        /// project, and adds an error when no match is found.
        /// </summary>
        class ValidateCanCreateExpenseAgainstProject
            : CPBusinessRule
        {
            public ValidateCanCreateExpenseAgainstProject(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            { }

            protected override void Execute(IRuleContext context)
            {
                var target = (ExpenseEntity)context.Target;

                // ExternalClient is not declared in this class, so it comes from the
                // CPBusinessBase side. When it is true, this rule adds nothing.
                if (target.ExternalClient)
                {
                    return;
                }

                // Existing rows are not rechecked, and the lookup waits until both the project and
                // the resource ids are present.
                if (!target.IsNew || target.ProjectId.Id == Guid.Empty || target.ResourceId.Id == Guid.Empty)
                {
                    return;
                }

                var data = ExpenseCommand.ValidateCanCreateExpenseAgainstProject(target.ProjectId.Id, target.ResourceId.Id);

                if (!data.Found)
                {
                    PageContentNameValueList pageContentValue =
                        PageContentNameValueList.GetStrings(new[] { 56825 });

                    var description = pageContentValue.GetPageContentValue(56825);

                    // Add value to context result list
                    context.AddErrorResult(description);
                }
            }
        }

        /// <summary>
        /// Checks the work code and work code category, and also the work location and group when
        /// the project allows location override, against what ExpenseCommand reports as valid. One
        /// error is added per offending field name, and the field name is formatted into the
        /// message.
        /// </summary>
        class ValidateWorkLocationAndCategory
            : CPBusinessRule
        {
            public ValidateWorkLocationAndCategory(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            { }

            protected override void Execute(IRuleContext context)
            {
                var target = (ExpenseEntity)context.Target;

                if (target.ExternalClient)
                {
                    return;
                }

                if (target.ProjectId.Id == Guid.Empty || target.ResourceId.Id == Guid.Empty)
                {
                    return;
                }

                // Without project/resource work defaults there is nothing to compare against, so
                // the rule passes.
                var defaults = ExpenseCommand.GetWorkLocationAndCategoryDefaults(target.ProjectId.Id, target.ResourceId.Id);

                if (!defaults.Found)
                {
                    return;
                }

                // Parts that are not set are sent as Guid.Empty. The reference fields are
                // null-checked, and the nullable work-code ids are unwrapped through HasValue.
                var data = ExpenseCommand.ValidateWorkLocAndCodeExist(
                    target.WorkLocationId != null ? target.WorkLocationId.Id : Guid.Empty,
                    target.WorkLocationGroupId != null ? target.WorkLocationGroupId.Id : Guid.Empty,
                    target.WorkCodeId.Id.HasValue ? target.WorkCodeId.Id.Value : Guid.Empty,
                    target.WorkCodeCategoryID.Id.HasValue ? target.WorkCodeCategoryID.Id.Value : Guid.Empty);

                PageContentNameValueList pageContentValue =
                    PageContentNameValueList.GetStrings(new[] { 56826 });

                // When nothing is found at all, both work-code fields are marked invalid, and the
                // two location fields as well when the defaults allow location override.
                if (!data.Found)
                {
                    context.AddErrorResult(pageContentValue.GetPageContentValue(56826, new[] { "WorkCodeId" }));
                    context.AddErrorResult(pageContentValue.GetPageContentValue(56826, new[] { "WorkCodeCategoryId" }));

                    if (defaults.AllowExpenseLocOverride)
                    {
                        context.AddErrorResult(pageContentValue.GetPageContentValue(56826, new[] { "WorkLocationId" }));
                        context.AddErrorResult(pageContentValue.GetPageContentValue(56826, new[] { "WorkLocationGroupId" }));
                    }
                }
                else
                {
                    // OutputWorkOptions is a bit set, and a field passes only when every bit it
                    // needs is on. Example: with WorkCodeExist on and WorkCodeDependency off, the
                    // AND with WorkCodeDependency is 0, so WorkCodeId gets an error.
                    if ((data.OutputWorkOptions & ExpenseCommand.WorkOptions.WorkCodeExist) == 0
                     || (data.OutputWorkOptions & ExpenseCommand.WorkOptions.WorkCodeDependency) == 0)
                    {
                        context.AddErrorResult(pageContentValue.GetPageContentValue(56826, new[] { "WorkCodeId" }));
                    }

                    if ((data.OutputWorkOptions & ExpenseCommand.WorkOptions.WorkCodeCategoryExist) == 0)
                    {
                        context.AddErrorResult(pageContentValue.GetPageContentValue(56826, new[] { "WorkCodeCategoryId" }));
                    }

                    // Without location override the location fields are not validated here.
                    // AssignedWorkLocationDefault overwrites them with the project defaults on
                    // save anyway.
                    if (!defaults.AllowExpenseLocOverride)
                    {
                        return;
                    }

                    if ((data.OutputWorkOptions & ExpenseCommand.WorkOptions.WorkLocationExist) == 0
                     || (data.OutputWorkOptions & ExpenseCommand.WorkOptions.WorkLocationDependency) == 0)
                    {
                        context.AddErrorResult(pageContentValue.GetPageContentValue(56826, new[] { "WorkLocationId" }));
                    }

                    if ((data.OutputWorkOptions & ExpenseCommand.WorkOptions.WorkLocationGroupExist) == 0)
                    {
                        context.AddErrorResult(pageContentValue.GetPageContentValue(56826, new[] { "WorkLocationGroupId" }));
                    }
                }
            }
        }
        /// <summary>
        /// Requires CustomerId and EngagementId to match the customer and engagement that own the
        /// project, with a separate error for each mismatch.
        /// </summary>
        class ValidateCustomerEngagementId
            : CPBusinessRule
        {
            public ValidateCustomerEngagementId(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            { }

            protected override void Execute(IRuleContext context)
            {
                var target = (ExpenseEntity)context.Target;

                if (target.ProjectId.Id == Guid.Empty || target.ResourceId.Id == Guid.Empty)
                {
                    return;
                }

                var customerAndEngagement =
                       ExpenseCommand.GetCustomerAndEngagementFromProject(target.ProjectId.Id);

                // If the project lookup finds nothing, the rule passes because there is nothing to
                // compare.
                if (!customerAndEngagement.Found)
                {
                    return;
                }

                PageContentNameValueList pageContentValue =
                             PageContentNameValueList.GetStrings(new[] { 56826 });

                if (target.CustomerId.Id != customerAndEngagement.CustomerId)
                {
                    context.AddErrorResult(pageContentValue.GetPageContentValue(56826, new[] { "CustomerId" }));
                }

                if (target.EngagementId.Id != customerAndEngagement.EngagementId)
                {
                    context.AddErrorResult(pageContentValue.GetPageContentValue(56826, new[] { "EngagementId" }));
                }
            }
        }
        /// <summary>
        /// For existing expenses, adds an error unless ExpenseCommand finds the expense editable on
        /// its project. New objects skip the lookup.
        /// </summary>
        class ValidateIsExpenseEditable
            : CPBusinessRule
        {
            public ValidateIsExpenseEditable(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            { }

            protected override void Execute(IRuleContext context)
            {
                var target = (ExpenseEntity)context.Target;

                if (target.IsNew || target.ProjectId.Id == Guid.Empty || target.ResourceId.Id == Guid.Empty)
                {
                    return;
                }

                var data = ExpenseCommand.ValidateIsExpenseEditable(target.ExpenseId, target.ProjectId.Id);

                if (data.Found)
                {
                    return;
                }

                PageContentNameValueList pageContentValue =
                       PageContentNameValueList.GetStrings(new[] { 56827 });

                var description = pageContentValue.GetPageContentValue(56827);

                // Add value to context result list
                context.AddErrorResult(description);
            }
        }

        /// <summary>
        /// Rejects only the case where UnitPrice and Quantity are both negative. One negative value
        /// with the other positive passes: Quantity -1 with UnitPrice 20 is allowed and gives -20.
        /// </summary>
        class ValidateNegativeEntryUnitPriceQuantity
            : CPBusinessRule
        {
            public ValidateNegativeEntryUnitPriceQuantity(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            { }

            protected override void Execute(IRuleContext context)
            {
                var target = (ExpenseEntity)context.Target;
                // The message list is loaded before the guard, so this lookup happens even when
                // the rule then returns early. The same order is used in the FedAudit and
                // threshold rules.
                var moduleId = new[] { "92319" };
                PageContentNameValueList pageContentValue =
                             PageContentNameValueList.GetStrings(moduleId);

                if (target.ProjectId.Id == Guid.Empty || target.ResourceId.Id == Guid.Empty)
                {
                    return;
                }

                if (target.UnitPrice < 0 && target.Quantity < 0)
                {
                    context.AddErrorResult(pageContentValue.GetPageContentValue("92319"));
                }
            }
        }

        class ValidateFedAuditMandatoryDescription
            : CPBusinessRule
        {
            public ValidateFedAuditMandatoryDescription(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            { }

            protected override void Execute(IRuleContext context)
            {
                var target = (ExpenseEntity)context.Target;
                var moduleId = new[] { "95734" };
                PageContentNameValueList pageContentValue =
                             PageContentNameValueList.GetStrings(moduleId);

                if (target.ProjectId.Id == Guid.Empty || target.ResourceId.Id == Guid.Empty)
                {
                    return;
                }

                // Only FedAudit expenses need a description. string.IsNullOrEmpty fails null and
                // "" but lets a whitespace-only Description pass.
                if (!target.FedAudit) { return; }

                if (string.IsNullOrEmpty(target.Description))
                {
                    context.AddErrorResult(pageContentValue.GetPageContentValue("95734"));
                }
            }
        }

        /// <summary>
        /// Same as the description rule, but for Reason. It skips new objects, so a reason is first
        /// required when an existing FedAudit expense is edited; SaveHistory later writes Reason as
        /// the audit Details.
        /// </summary>
        class ValidateFedAuditMandatoryReason
            : CPBusinessRule
        {
            public ValidateFedAuditMandatoryReason(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            { }

            protected override void Execute(IRuleContext context)
            {
                var target = (ExpenseEntity)context.Target;
                var moduleId = new[] { "93591" };
                PageContentNameValueList pageContentValue =
                             PageContentNameValueList.GetStrings(moduleId);

                if (target.ProjectId.Id == Guid.Empty || target.ResourceId.Id == Guid.Empty)
                {
                    return;
                }

                if (!target.FedAudit || target.IsNew) { return; }

                if (string.IsNullOrEmpty(target.Reason))
                {
                    context.AddErrorResult(pageContentValue.GetPageContentValue("93591"));
                }
            }
        }

        /// <summary>
        /// Accepts UnitPrice only when it is non-zero and within ±99999999999.9999. The empty
        /// if-branch is the pass case, and the else-branch adds the error.
        /// </summary>
        class ValidatePriceThreshold
            : CPBusinessRule
        {
            public ValidatePriceThreshold(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            { }

            protected override void Execute(IRuleContext context)
            {
                var target = (ExpenseEntity)context.Target;
                var moduleId = new[] { "97035" };
                // Only the negative limit is stored; Math.Abs gives the upper bound, so the range
                // is symmetric. Example: 0 fails, -5 passes, 100000000000 fails.
                var priceLimitValidation = -99999999999.9999M;
                PageContentNameValueList pageContentValue =
                             PageContentNameValueList.GetStrings(moduleId);

                if (target.ProjectId.Id == Guid.Empty || target.ResourceId.Id == Guid.Empty)
                {
                    return;
                }

                if (target.UnitPrice != 0 && target.UnitPrice <= Math.Abs(priceLimitValidation) && target.UnitPrice >= priceLimitValidation)
                {

                }
                else
                {
                    context.AddErrorResult(pageContentValue.GetPageContentValue("97035"));
                }

            }
        }
        /// <summary>
        /// Same shape as the price rule, with a limit of ±9999999.99. Example: Quantity 2.5 passes,
        /// 0 fails, 10000000 fails.
        /// </summary>
        class ValidateQuantityThreshold
            : CPBusinessRule
        {
            public ValidateQuantityThreshold(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            { }

            protected override void Execute(IRuleContext context)
            {
                var target = (ExpenseEntity)context.Target;
                var moduleId = new[] { "96950" };
                var quantityLimitValidation = -9999999.99M;
                PageContentNameValueList pageContentValue =
                             PageContentNameValueList.GetStrings(moduleId);

                if (target.ProjectId.Id == Guid.Empty || target.ResourceId.Id == Guid.Empty)
                {
                    return;
                }

                if (target.Quantity != 0 && target.Quantity <= Math.Abs(quantityLimitValidation) && target.Quantity >= quantityLimitValidation)
                {

                }
                else
                {
                    context.AddErrorResult(pageContentValue.GetPageContentValue("96950"));
                }

            }
        }

        /// <summary>
        /// Accepts ExchangeRate in the range (0, 99999999.99999999999], so zero and negative rates
        /// fail. The literal has 19 significant digits, which decimal represents exactly.
        /// </summary>
        class ValidateExchangeRateThreshold
            : CPBusinessRule
        {
            public ValidateExchangeRateThreshold(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            { }

            protected override void Execute(IRuleContext context)
            {
                var target = (ExpenseEntity)context.Target;
                var moduleId = new[] { "62396" };
                var exchangeRateLimitValidation = 99999999.99999999999M;
                PageContentNameValueList pageContentValue =
                             PageContentNameValueList.GetStrings(moduleId);

                if (target.ProjectId.Id == Guid.Empty || target.ResourceId.Id == Guid.Empty)
                {
                    return;
                }

                if (target.ExchangeRate > 0 && target.ExchangeRate <= exchangeRateLimitValidation)
                {

                }
                else
                {
                    context.AddErrorResult(pageContentValue.GetPageContentValue("62396"));
                }
            }
        }
        /// <summary>
        /// Checks the line amount Quantity × UnitPrice and that amount multiplied by ExchangeRate.
        /// Both must be non-zero and within their own limits.
        /// </summary>
        class ValidateAmountThreshold
            : CPBusinessRule
        {
            public ValidateAmountThreshold(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            { }

            protected override void Execute(IRuleContext context)
            {
                var target = (ExpenseEntity)context.Target;
                var moduleId = new[] { "93187" };
                // Both products are computed before the project/resource guard. Decimal
                // multiplication throws OverflowException rather than wrapping if a product leaves
                // decimal's range.
                var expenseAmount = target.Quantity * target.UnitPrice;
                var ccCalculatedExpenseAmount = expenseAmount * target.ExchangeRate;
                var priceLimitValidation = -99999999999.99M;
                var expenseLimitValidation = -9999999999999999999.99M;
                PageContentNameValueList pageContentValue =
                             PageContentNameValueList.GetStrings(moduleId);

                if (target.ProjectId.Id == Guid.Empty || target.ResourceId.Id == Guid.Empty)
                {
                    return;
                }

                // Example: Quantity 3, UnitPrice 20 and ExchangeRate 1.5 give 60 and 90. Both are
                // non-zero and inside ±99999999999.99 and ±9999999999999999999.99, so no error is
                // added. Any zero factor makes an amount 0 and fails.
                if (expenseAmount != 0 && expenseAmount <= Math.Abs(priceLimitValidation) && expenseAmount >= priceLimitValidation
                    && ccCalculatedExpenseAmount != 0 && ccCalculatedExpenseAmount <= Math.Abs(expenseLimitValidation) && ccCalculatedExpenseAmount >= expenseLimitValidation)
                {

                }
                else
                {
                    context.AddErrorResult(pageContentValue.GetPageContentValue("93187"));
                }
            }
        }

        /// <summary>
        /// When tax is enabled for the category, type, work location and date, RecoverableTaxId
        /// must be set and must equal the default tax id from GetExpenseTax.
        /// </summary>
        class ValidateTaxType
            : CPBusinessRule
        {
            public ValidateTaxType(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            { }

            protected override void Execute(IRuleContext context)
            {
                var target = (ExpenseEntity)context.Target;
                if (target.ProjectId.Id == Guid.Empty || target.ResourceId.Id == Guid.Empty)
                {
                    return;
                }
                // (DateTime)ExpenseDate uses SmartDate's explicit conversion. This rule, the two
                // tax rules after it and AssignedTaxAmountDefault each repeat the same
                // GetExpenseTax lookup with the same arguments.
                var taxDefaults = ExpenseCommand.GetExpenseTax(target.WorkLocationGroupId.Id, target.WorkLocationId.Id,
                                            target.CategoryId.Id, target.ExpenseType.Id,
                                            (DateTime)target.ExpenseDate);

                if (!taxDefaults.EnableTax) { return; }

                // The Guid? comparison lifts the default id. Examples: null gives an error, the
                // default id passes, any other id gives an error.
                if (target.RecoverableTaxId == null || target.RecoverableTaxId != taxDefaults.RecoverableTaxId)
                {
                    PageContentNameValueList pageContentValue =
                        PageContentNameValueList.GetStrings(new[] { 56828 });

                    context.AddErrorResult(pageContentValue.GetPageContentValue(56828));
                }
            }
        }
        class ValidateTaxAmountThreshold
            : CPBusinessRule
        {
            public ValidateTaxAmountThreshold(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            { }

            protected override void Execute(IRuleContext context)
            {
                var target = (ExpenseEntity)context.Target;
                var moduleId = new[] { "91158" };
                PageContentNameValueList pageContentValue =
                             PageContentNameValueList.GetStrings(moduleId);

                if (target.ProjectId.Id == Guid.Empty || target.ResourceId.Id == Guid.Empty)
                {
                    return;
                }

                var taxDefaults =
                    ExpenseCommand.GetExpenseTax(target.WorkLocationGroupId.Id, target.WorkLocationId.Id,
                                        target.CategoryId.Id, target.ExpenseType.Id,
                                        (DateTime)target.ExpenseDate);

                if (!taxDefaults.EnableTax) { return; }

                var expenseAmount = target.Quantity * target.UnitPrice;
                
                // The tax must be smaller in size than the amount and carry the same sign. With
                // amount 100: tax 20 passes, tax 100 or 150 fails, tax -20 fails. With amount
                // -100: tax -20 passes, tax -100 fails. Zero passes, and a null TaxAmount passes
                // because lifted comparisons with null are false.
                if ((target.TaxAmount >= expenseAmount && target.TaxAmount > 0)
                 || (target.TaxAmount <= expenseAmount && target.TaxAmount < 0))
                {
                    context.AddErrorResult(pageContentValue.GetPageContentValue("91158"));
                }
            }
        }

        /// <summary>
        /// Checks TaxAmount against the tax defaults. With no default tax id, any non-zero tax
        /// fails. Otherwise: if tax is enabled the rule passes; if it is auto-calculated the tax
        /// must equal calTaxAmount; if neither, it must be null or zero.
        /// </summary>
        class ValidateTaxAmountEditable
            : CPBusinessRule
        {
            public ValidateTaxAmountEditable(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            { }

            protected override void Execute(IRuleContext context)
            {
                var target = (ExpenseEntity)context.Target;
                if (target.ProjectId.Id == Guid.Empty || target.ResourceId.Id == Guid.Empty)
                {
                    return;
                }
                PageContentNameValueList pageContentValue =
                       PageContentNameValueList.GetStrings(new[] { 56829 });

                var taxDefaults = ExpenseCommand.GetExpenseTax(target.WorkLocationGroupId.Id, target.WorkLocationId.Id,
                                            target.CategoryId.Id, target.ExpenseType.Id,
                                            (DateTime)target.ExpenseDate);

                // This branch uses the same null-or-zero test as the final else-branch, but
                // applies it before EnableTax is looked at.
                if (taxDefaults.RecoverableTaxId == Guid.Empty)
                {
                    if (target.TaxAmount != null && target.TaxAmount != 0)
                    {
                        context.AddErrorResult(pageContentValue.GetPageContentValue(56829));
                    }

                    return;
                }

                if (taxDefaults.EnableTax) { return; }

                // Example: Percentage 10, Quantity 2 and UnitPrice 55 make calTaxAmount 10.00. A
                // TaxAmount of 10.00 or null passes; 9.99 fails.
                if (taxDefaults.AutoCal)
                {
                    if (target.TaxAmount != null &&
                        target.TaxAmount !=
                        target.calTaxAmount(taxDefaults.Percentage, target.Quantity,
                                            target.UnitPrice))
                    {
                        context.AddErrorResult(pageContentValue.GetPageContentValue(56829));
                    }
                }
                else
                {
                    if (target.TaxAmount != null && target.TaxAmount != 0)
                    {
                        context.AddErrorResult(pageContentValue.GetPageContentValue(56829));
                    }
                }
            }
        }

        /// <summary>
        /// Two steps: the currency code must be accepted by the currency system lookup, and if
        /// currency is not enabled for the category and type, it must also be the default or the
        /// resource base currency.
        /// </summary>
        class ValidateUseDefaultCurrencyIfEnableCurrencyDisabled
            : CPBusinessRule
        {
            public ValidateUseDefaultCurrencyIfEnableCurrencyDisabled(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            {
            }

            protected override void Execute(IRuleContext context)
            {
                var target = (ExpenseEntity)context.Target;

                if (target.ProjectId.Id == Guid.Empty || target.ResourceId.Id == Guid.Empty)
                {
                    return;
                }

                PageContentNameValueList pageContentValue = PageContentNameValueList.GetStrings(new[] { "56826" });

                // check if currency system is turned on
                var data = ExpenseCommand.ValidateIsCurrencySystemEnabled(target.CurrencyCode.Id);
                // If the code itself is rejected, one Currency error is added and the rule stops
                // without loading the defaults.
                if (!data.Found)
                {
                    context.AddErrorResult(pageContentValue.GetPageContentValue(56826, new[] { "Currency" }));
                    return;
                }

                // if currency is disabled, only the default or the base currency is allowed
                data = ExpenseCommand.GetExpenseDefaults(target.CategoryId.Id, target.ExpenseType.Id);
                // Case is ignored here. Example: default EUR, base USD and code usd passes, while
                // GBP fails. With EnableCurrency on, any accepted code passes. Because &&
                // short-circuits, the base-currency lookup runs only when the default does not
                // match.
                if (!data.EnableCurrency && !string.Equals(target.CurrencyCode.Id, data.DefaultCurrency, StringComparison.OrdinalIgnoreCase)
                    && !string.Equals(target.CurrencyCode.Id, ResourceInformation.GetResourceInformation(target.ResourceId.Id).BaseCurrency, StringComparison.OrdinalIgnoreCase))
                {
                    context.AddErrorResult(pageContentValue.GetPageContentValue(56826, new[] { "Currency" }));
                }


            }
        }

        /// <summary>
        /// When the category/type defaults mark the quantity as fixed, Quantity must equal the
        /// default exactly. Decimal equality ignores trailing zeros, so a default of 1 and a
        /// Quantity of 1.00 pass.
        /// </summary>
        class ValidateFixedQuantityNotEditable
            : CPBusinessRule
        {
            public ValidateFixedQuantityNotEditable(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            {
            }

            protected override void Execute(IRuleContext context)
            {
                var target = (ExpenseEntity)context.Target;

                if (target.ProjectId.Id == Guid.Empty || target.ResourceId.Id == Guid.Empty)
                {
                    return;
                }

                var defaults = ExpenseCommand.GetExpenseDefaults(target.CategoryId.Id, target.ExpenseType.Id);
                if (!defaults.FixedQuantity) { return; }
                if (defaults.Quantity != target.Quantity)
                {
                    PageContentNameValueList pageContentValue =
                           PageContentNameValueList.GetStrings(new[] { 56830 });
                    context.AddErrorResult(pageContentValue.GetPageContentValue(56830));
                }
            }
        }

        /// <summary>
        /// Same as the fixed-quantity rule, but compares UnitPrice with the default UnitCost; the
        /// two rules share one message key.
        /// </summary>
        class ValidateUnitCostNotEditable
            : CPBusinessRule
        {
            public ValidateUnitCostNotEditable(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            {
            }

            protected override void Execute(IRuleContext context)
            {
                var target = (ExpenseEntity)context.Target;

                if (target.ProjectId.Id == Guid.Empty || target.ResourceId.Id == Guid.Empty)
                {
                    return;
                }

                var defaults = ExpenseCommand.GetExpenseDefaults(target.CategoryId.Id, target.ExpenseType.Id);
                if (!defaults.FixedUnitCost) { return; }
                if (defaults.UnitCost != target.UnitPrice)
                {
                    PageContentNameValueList pageContentValue =
                           PageContentNameValueList.GetStrings(new[] { 56830 });
                    context.AddErrorResult(pageContentValue.GetPageContentValue(56830));
                }
            }
        }
        #endregion

        #region " Criteria "
        /// <summary>
        /// Serializable criteria that routes DataPortal.Create to the customer overload of
        /// DataPortal_Create. Its setters use LoadProperty, so the values are stored without any
        /// rule processing.
        /// </summary>
        [Serializable]
        protected internal class CriteriaNewExpenseForCustomer
            : CPCriteriaBase<CriteriaNewExpenseForCustomer>
        {
            internal Guid NewExpenseId
            {
                get { return ReadProperty(NewExpenseIdProperty); }
                set { LoadProperty(NewExpenseIdProperty, value); }
            }
            public static readonly PropertyInfo<Guid> NewExpenseIdProperty = RegisterProperty<Guid>(p => p.NewExpenseId);

            internal Guid CustomerId
            {
                get { return ReadProperty(CustomerIdProperty); }
                set { LoadProperty(CustomerIdProperty, value); }
            }
            public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);

            internal CriteriaNewExpenseForCustomer()
            {
            }

            internal CriteriaNewExpenseForCustomer(Guid expenseId, Guid customerId)
            {
                CustomerId = customerId;
                NewExpenseId = expenseId;
            }
        }
        /// <summary>
        /// Criteria for the engagement-seeded create. The overload it selects also copies FedAudit
        /// and BillingOfficeId from the engagement.
        /// </summary>
        [Serializable]
        protected internal class CriteriaNewExpenseForEngagement
            : CPCriteriaBase<CriteriaNewExpenseForEngagement>
        {
            internal Guid NewExpenseId
            {
                get { return ReadProperty(NewExpenseIdProperty); }
                set { LoadProperty(NewExpenseIdProperty, value); }
            }
            public static readonly PropertyInfo<Guid> NewExpenseIdProperty = RegisterProperty<Guid>(p => p.NewExpenseId);

            internal Guid EngagementId
            {
                get { return ReadProperty(EngagementIdProperty); }
                set { LoadProperty(EngagementIdProperty, value); }
            }
            public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);

            internal CriteriaNewExpenseForEngagement()
            {
            }

            internal CriteriaNewExpenseForEngagement(Guid expenseId, Guid engagementId)
            {
                EngagementId = engagementId;
                NewExpenseId = expenseId;
            }
        }
        /// <summary>
        /// Criteria for the project-seeded create, which loads customer, engagement, project and
        /// the project's work defaults.
        /// </summary>
        [Serializable]
        protected internal class CriteriaNewExpenseForProject
            : CPCriteriaBase<CriteriaNewExpenseForProject>
        {
            internal Guid NewExpenseId
            {
                get { return ReadProperty(NewExpenseIdProperty); }
                set { LoadProperty(NewExpenseIdProperty, value); }
            }
            public static readonly PropertyInfo<Guid> NewExpenseIdProperty = RegisterProperty<Guid>(p => p.NewExpenseId);

            internal Guid ProjectId
            {
                get { return ReadProperty(ProjectIdProperty); }
                set { LoadProperty(ProjectIdProperty, value); }
            }
            public static readonly PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>(c => c.ProjectId);

            internal CriteriaNewExpenseForProject()
            {
            }

            internal CriteriaNewExpenseForProject(Guid expenseId, Guid projectId)
            {
                ProjectId = projectId;
                NewExpenseId = expenseId;
            }
        }

        /// <summary>
        /// Carries an expense id together with a card feed id. It selects both the create overload
        /// that stores CCFeedId and the fetch overload that passes the feed id to the stored
        /// procedure.
        /// </summary>
        [Serializable]
        protected internal class CriteriaExpenseWithTransaction
            : CPCriteriaBase<CriteriaExpenseWithTransaction>
        {
            internal Guid ExpenseId
            {
                get { return ReadProperty(ExpenseIdProperty); }
                set { LoadProperty(ExpenseIdProperty, value); }
            }
            internal static PropertyInfo<Guid> ExpenseIdProperty = RegisterProperty<Guid>(p => p.ExpenseId);

            internal Guid ccFeedId
            {
                get { return ReadProperty(ccFeedIdProperty); }
                set { LoadProperty(ccFeedIdProperty, value); }
            }
            internal static PropertyInfo<Guid> ccFeedIdProperty = RegisterProperty<Guid>(p => p.ccFeedId);


            internal CriteriaExpenseWithTransaction()
            {

            }

            internal CriteriaExpenseWithTransaction(Guid expenseId, Guid ccfeedId)
            {
                ExpenseId = expenseId;
                ccFeedId = ccfeedId;
            }
        }
        #endregion

        #region " Factory Methods and Constructor"

        /// <summary>
        /// DisableIEditableObject turns off CSLA's IEditableObject support, so data-binding
        /// BeginEdit/CancelEdit calls do not take or restore undo snapshots on this object.
        /// </summary>
        public ExpenseEntity()
        {
            DisableIEditableObject = true;
        }

        /// <summary>
        /// List loaders call this to wrap one reader row in a child fetch. suppressRuleCheck skips
        /// rule checking, which saves the rules' database lookups when many rows are loaded.
        /// </summary>
        internal static ExpenseEntity GetItem(CPSafeDataReader reader, bool suppressRuleCheck = false)
        {
            return DataPortal.FetchChild<ExpenseEntity>(reader, suppressRuleCheck);
        }
        #region " Child Create "
        /// <summary>
        /// Creates an unsaved expense with a fresh Guid. The data portal matches
        /// SingleCriteria&lt;ExpenseEntity, Guid&gt; to the DataPortal_Create overload that takes
        /// it.
        /// </summary>
        public static ExpenseEntity NewExpense()
        {
            return DataPortal.Create<ExpenseEntity>(new SingleCriteria<ExpenseEntity, Guid>(Guid.NewGuid()));
        }

        public static ExpenseEntity NewExpense(Guid newExpenseEntityId)
        {
            return DataPortal.Create<ExpenseEntity>(new SingleCriteria<ExpenseEntity, Guid>(newExpenseEntityId));
        }
        /// <summary>
        /// Same as above, but also records the card feed id through CriteriaExpenseWithTransaction.
        /// </summary>
        public static ExpenseEntity NewExpense(Guid newExpenseEntityId, Guid ccFeedId)
        {
            return DataPortal.Create<ExpenseEntity>(new CriteriaExpenseWithTransaction(newExpenseEntityId, ccFeedId));
        }


        #endregion
        #region " Fetch "

        /// <summary>
        /// Fetches by id with no feed; DataPortal_Fetch passes Guid.Empty as the feed id.
        /// </summary>
        public static ExpenseEntity GetExpense(Guid id)
        {
            return DataPortal.Fetch<ExpenseEntity>(new SingleCriteria<ExpenseEntity, Guid>(id));
        }

        /// <summary>
        /// Fetches by expense id and card feed id, both sent to daExpenseEdit_GetPK.
        /// </summary>
        public static ExpenseEntity GetExpense(Guid id, Guid ccFeedId)
        {
            return DataPortal.Fetch<ExpenseEntity>(new CriteriaExpenseWithTransaction(id, ccFeedId));
        }


        #endregion

        #region " Delete "

        /// <summary>
        /// Deletes by id without loading the object. The report-membership check in
        /// DataPortal_Delete still applies and can throw RecordNotDeletedWarning.
        /// </summary>
        public static void DeleteExpense(Guid id)
        {
            DataPortal.Delete<ExpenseEntity>(
            new SingleCriteria<ExpenseEntity, Guid>(id));
        }

        #endregion

        #endregion

        #region " Child Create "
        /// <summary>
        /// These three factories seed a new expense from a customer, engagement or project. Each
        /// matching create overload throws RecordNotFoundException when the id has no row.
        /// </summary>
        public static ExpenseEntity NewExpenseForCustomer(Guid newExpenseId, Guid customerId)
        {
            return DataPortal.Create<ExpenseEntity>(new CriteriaNewExpenseForCustomer(newExpenseId, customerId));
        }

        public static ExpenseEntity NewExpenseForEngagement(Guid newExpenseId, Guid engagementId)
        {
            return DataPortal.Create<ExpenseEntity>(new CriteriaNewExpenseForEngagement(newExpenseId, engagementId));
        }

        public static ExpenseEntity NewExpenseForProject(Guid newExpenseId, Guid projectId)
        {
            return DataPortal.Create<ExpenseEntity>(new CriteriaNewExpenseForProject(newExpenseId, projectId));
        }

        protected void InitializeLists()
        {
        }

        /// <summary>
        /// Child create used when an expense is added under an expense report. A new Guid is
        /// generated here, and only the report id is taken from the parent.
        /// </summary>
        protected void Child_Create(SingleCriteria<ExpenseEntity, ExpenseReportEntity> criteria)
        {
            InitializeIdentityFields();
            InitializeLists();

            LoadProperty(ExpenseIdProperty, Guid.NewGuid());
            LoadProperty(ExpenseReportIDProperty, criteria.Value.ExpenseReportID);

            // Business rules
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Every create overload runs in the same order: identity fields and lists are initialized
        /// first, then the keys and looked-up values are loaded, and CheckRules runs last so the
        /// rules see the final starting state.
        /// </summary>
        protected void DataPortal_Create(SingleCriteria<ExpenseEntity, Guid> criteria)
        {
            InitializeIdentityFields();
            InitializeLists();

            LoadProperty(ExpenseIdProperty, criteria.Value);

            // Business rules
            BusinessRules.CheckRules();
        }
        protected void DataPortal_Create(CriteriaExpenseWithTransaction criteria)
        {
            InitializeIdentityFields();
            InitializeLists();

            LoadProperty(ExpenseIdProperty, criteria.ExpenseId);
            // Storing the feed id lets the later insert pass it as @CCFeedId.
            LoadProperty(CCFeedIdProperty, criteria.ccFeedId);
            // Business rules
            BusinessRules.CheckRules();
        }
        protected void DataPortal_Create(CriteriaNewExpenseForCustomer criteria)
        {
            InitializeIdentityFields();
            InitializeLists();

            LoadProperty(ExpenseIdProperty, criteria.NewExpenseId);

            Database database = CPUtilities.CreateDatabase();
            // Inline SQL with a parameter for the id. WITH (NOLOCK) is a SQL Server table hint
            // that reads without shared locks and can see uncommitted data.
            using (DbCommand sqlCommand =
                CPUtilities.GetSqlStringCommand(database, "SELECT CustomerId, Name, Alternatename "
                                               + "FROM CUSTOMER WITH (NOLOCK) WHERE CustomerId=@CustomerId"))
            {
                database.AddInParameter(sqlCommand, "@CustomerId", DbType.Guid, criteria.CustomerId);

                using (CPSafeDataReader reader = new CPSafeDataReader(database.ExecuteReader(sqlCommand)))
                {
                    if (reader.Read())
                    {
                        LoadProperty(CustomerIdProperty,
                                     new IdentityField<Guid>(reader.GetGuid("CustomerId"), reader.GetString("Name"), reader.GetString("Alternatename")));
                    }
                    else
                    {
                        // A missing customer aborts creation, and the exception propagates out of
                        // DataPortal.Create.
                        throw new RecordNotFoundException();
                    }
                }
            }

            // Business rules
            BusinessRules.CheckRules();
        }

        protected void DataPortal_Create(CriteriaNewExpenseForEngagement criteria)
        {
            InitializeIdentityFields();
            InitializeLists();

            LoadProperty(ExpenseIdProperty, criteria.NewExpenseId);

            Database database = CPUtilities.CreateDatabase();

            StringBuilder sb = new StringBuilder();

            // Customer and engagement come from one join, and the Name columns are aliased
            // cName/eName so the reader can tell them apart. FedAudit and BillingOfficeId are
            // copied so the FedAudit rules and the cutoff check have values before the first save.
            sb.Append("SELECT cus.CustomerId, cus.Name cName, cus.Alternatename cAlt, ");
            sb.Append("eng.EngagementId, eng.Name eName, eng.Alternatename eAlt, eng.FedAudit,eng.BillingOfficeId  ");
            sb.Append("FROM CUSTOMER cus WITH (NOLOCK) INNER JOIN Engagement eng WITH (NOLOCK) ");
            sb.Append("ON cus.CustomerId=eng.CustomerId ");
            sb.Append("WHERE eng.EngagementId=@EngagementId");

            using (DbCommand sqlCommand = CPUtilities.GetSqlStringCommand(database, sb.ToString()))
            {
                database.AddInParameter(sqlCommand, "@EngagementId", DbType.Guid, criteria.EngagementId);

                using (CPSafeDataReader reader = new CPSafeDataReader(database.ExecuteReader(sqlCommand)))
                {
                    if (reader.Read())
                    {
                        LoadProperty(CustomerIdProperty,
                                     new IdentityField<Guid>(reader.GetGuid("CustomerId"), reader.GetString("cName"), reader.GetString("cAlt")));

                        LoadProperty(EngagementIdProperty,
                                     new IdentityField<Guid>(reader.GetGuid("EngagementId"), reader.GetString("eName"), reader.GetString("eAlt")));
                        LoadProperty(FedAuditProperty, reader.GetBoolean("FedAudit"));
                        LoadProperty(BillingOfficeIdProperty, reader.GetGuid("BillingOfficeId"));
                    }
                    else
                    {
                        throw new RecordNotFoundException();
                    }
                }
            }

            // Business rules
            BusinessRules.CheckRules();
        }

        protected void DataPortal_Create(CriteriaNewExpenseForProject criteria)
        {
            InitializeIdentityFields();
            InitializeLists();

            LoadProperty(ExpenseIdProperty, criteria.NewExpenseId);

            Database database = CPUtilities.CreateDatabase();

            StringBuilder sb = new StringBuilder();

            sb.Append("SELECT cus.customerId, cus.Name cName, cus.Alternatename cAlt, ");
            sb.Append("eng.EngagementId, eng.Name eName, eng.Alternatename eAlt, ");
            sb.Append("prj.ProjectId, prj.Name pName, prj.Alternatename pAlt, prj.Billable, ");
            sb.Append("pwd.WorkLocationGroupID, wlg.Name wlgName, ");
            sb.Append("pwd.WorkLocationID, wl.Name wlName, ");
            sb.Append("pwd.WorkCodeCategoryID, wcc.Name wccName, ");
            sb.Append("pwd.WorkCodeID, wc.Name wcName, ");
            sb.Append("pwd.AllLocations, pwd.AllWorkCodes, ");
            sb.Append("pwd.AllowExpenseLocOverride, pwd.AllowNonProjectLocations, prj.AllowExpenseOveride,eng.FedAudit,eng.BillingOfficeId ");
            sb.Append("FROM CUSTOMER cus WITH (NOLOCK) INNER JOIN Engagement eng WITH (NOLOCK) ");
            sb.Append("ON cus.CustomerId=eng.CustomerId ");
            sb.Append("INNER JOIN Project prj WITH (NOLOCK) ON prj.EngagementId=eng.EngagementId ");
            // The project row is required through the inner joins with engagement and customer.
            // The work defaults and their names come through LEFT OUTER JOINs, so a project
            // without a ProjectWorkDefaults row still returns a row, with those columns null.
            sb.Append("LEFT OUTER JOIN ProjectWorkDefaults pwd WITH (NOLOCK) ON prj.ProjectId=pwd.projectId ");
            sb.Append("LEFT OUTER JOIN Worklocationgroups wlg WITH (NOLOCK) ON pwd.Worklocationgroupid = wlg.Worklocationgroupid ");
            sb.Append("LEFT OUTER JOIN Worklocations wl WITH (NOLOCK) ON pwd.Worklocationid = wl.Worklocationid ");
            sb.Append("LEFT OUTER JOIN Workcodecategories wcc WITH (NOLOCK) ON pwd.Workcodecategoryid = wcc.Workcodecategoryid ");
            sb.Append("LEFT OUTER JOIN Workcodes wc WITH (NOLOCK) ON pwd.Workcodeid = wc.Workcodeid ");
            sb.Append("WHERE prj.ProjectId=@ProjectId");

            using (DbCommand sqlCommand = CPUtilities.GetSqlStringCommand(database, sb.ToString()))
            {
                database.AddInParameter(sqlCommand, "@ProjectId", DbType.Guid, criteria.ProjectId);

                using (CPSafeDataReader reader = new CPSafeDataReader(database.ExecuteReader(sqlCommand)))
                {
                    if (reader.Read())
                    {
                        LoadProperty(CustomerIdProperty,
                                     new IdentityField<Guid>(reader.GetGuid("CustomerId"), reader.GetString("cName"), reader.GetString("cAlt")));

                        LoadProperty(EngagementIdProperty,
                                     new IdentityField<Guid>(reader.GetGuid("EngagementId"), reader.GetString("eName"), reader.GetString("eAlt")));

                        LoadProperty(ProjectIdProperty,
                                     new IdentityField<Guid>(reader.GetGuid("ProjectId"), reader.GetString("pName"), reader.GetString("pAlt")));

                        LoadProperty(WorkLocationGroupIdProperty,
                                     new IdentityField<Guid>(reader.GetGuid("WorkLocationGroupID"), reader.GetString("wlgName")));

                        LoadProperty(WorkLocationIdProperty,
                                     new IdentityField<Guid>(reader.GetGuid("WorkLocationID"), reader.GetString("wlName")));

                        LoadProperty(WorkCodeCategoryIDProperty,
                                     new IdentityField<Guid?>(reader.GetGuid("WorkCodeCategoryID"), reader.GetString("wccName")));

                        LoadProperty(WorkCodeIdProperty,
                                     new IdentityField<Guid?>(reader.GetGuid("WorkCodeID"), reader.GetString("wcName")));

                        // The same columns feed the def* fields, so the project's starting work
                        // values stay available after the user edits the work fields.
                        LoadProperty(defWorkLocationGroupIdProperty,
                                     new IdentityField<Guid>(reader.GetGuid("WorkLocationGroupID"), reader.GetString("wlgName")));

                        LoadProperty(defWorkLocationIdProperty,
                                    new IdentityField<Guid>(reader.GetGuid("WorkLocationID"), reader.GetString("wlName")));

                        LoadProperty(defWorkCodeCategoryIDProperty,
                                    new IdentityField<Guid?>(reader.GetGuid("WorkCodeCategoryID"), reader.GetString("wccName")));

                        LoadProperty(defWorkCodeIdProperty,
                                    new IdentityField<Guid?>(reader.GetGuid("WorkCodeID"), reader.GetString("wcName")));

                        LoadProperty(AllLocationsProperty, reader.GetBoolean("AllLocations"));
                        LoadProperty(AllWorkCodesProperty, reader.GetBoolean("AllWorkCodes"));
                        LoadProperty(AllowExpenseLocOverrideProperty, reader.GetBoolean("AllowExpenseLocOverride"));
                        // The column is spelled AllowExpenseOveride in the SELECT and here; the
                        // two must stay identical for the read to find it.
                        LoadProperty(AllowExpenseOverrideProperty, reader.GetBoolean("AllowExpenseOveride"));
                        LoadProperty(AllowNonProjectLocationsProperty, reader.GetBoolean("AllowNonProjectLocations"));
                        LoadProperty(BillableProperty, reader.GetBoolean("Billable"));
                        LoadProperty(FedAuditProperty, reader.GetBoolean("FedAudit"));
                        LoadProperty(BillingOfficeIdProperty, reader.GetGuid("BillingOfficeId"));
                    }
                    else
                    {
                        throw new RecordNotFoundException();
                    }
                }
            }

            // Business rules
            BusinessRules.CheckRules();
        }

        #endregion

        #region " Child Fetch "

        /// <summary>
        /// A child fetch calls SetupPropertyTracking after loading, so such objects have
        /// OriginalValues for the update history.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader, bool suppressRuleCheck = false)
        {
            // Initialize identity fields
            InitializeIdentityFields();
            InitializeLists();

            // Fetch maps the row first, then SetupPropertyTracking takes the snapshot; taken
            // earlier, the snapshot would hold the initial values instead of the stored ones.
            Fetch(reader);
            SetupPropertyTracking();

            // When suppressRuleCheck is true, the rules are not evaluated after the load.
            if (suppressRuleCheck)
            {
                return;
            }

            // Business rules
            BusinessRules.CheckRules();
        }

        #endregion

        #region " Data Portal Fetch "

        /// <summary>
        /// Both fetch overloads lead into DefineFetch; this one passes Guid.Empty as the feed id.
        /// </summary>
        protected void DataPortal_Fetch(SingleCriteria<ExpenseEntity, Guid> criteria)
        {
            DefineFetch(criteria.Value, Guid.Empty);
        }

        protected void DataPortal_Fetch(CriteriaExpenseWithTransaction criteria)
        {
            DefineFetch(criteria.ExpenseId, criteria.ccFeedId);
        }
        /// <summary>
        /// Runs daExpenseEdit_GetPK with the expense id and feed id and maps the first row through
        /// Fetch. It then snapshots the tracked fields and checks the rules. A result with no rows
        /// throws RecordNotFoundException before any snapshot is taken.
        /// </summary>
        private void DefineFetch(Guid ExpenseId, Guid ccFeedId)
        {
            // Initialize identity fields
            InitializeIdentityFields();
            InitializeLists();

            Database database = CPUtilities.CreateDatabase();

            using (DbCommand sqlCommand = CPUtilities.GetStoredProcCommand(database, "daExpenseEdit_GetPK"))
            {
                database.AddInParameter(sqlCommand, "@ExpenseId", DbType.Guid, ExpenseId);
                database.AddInParameter(sqlCommand, "@CCFeedId", DbType.Guid, ccFeedId);

                using (CPSafeDataReader reader = new CPSafeDataReader(database.ExecuteReader(sqlCommand)))
                {
                    if (reader.Read())
                    {
                        Fetch(reader);
                    }
                    else
                    {
                        throw new RecordNotFoundException();
                    }

                    // expense may be attached to expense report
                    reader.NextResult();
                }
            }

            // The snapshot is taken once the row is mapped and before CheckRules.
            // CreateTraceHistory later compares edits against these stored values.
            SetupPropertyTracking();
            // Business rules
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Maps one result row into the properties with LoadProperty, which does not mark the
        /// object dirty. Column names must match both daExpenseEdit_GetPK and any list query whose
        /// reader goes through GetItem. Properties not read here, such as SubmittedForApproval,
        /// keep their defaults.
        /// </summary>
        private void Fetch(CPSafeDataReader reader)
        {
            LoadProperty(CustomerIdProperty,
                         reader.GetIdentityField("CustomerId", "CustomerName", "CustomerAlternateName"));

            LoadProperty(EngagementIdProperty,
                         reader.GetIdentityField("EngagementId", "EngagementName", "EngagementAlternateName"));

            LoadProperty(ProjectIdProperty,
                         reader.GetIdentityField("ProjectId", "ProjectName", "ProjectAlternateName"));

            // Nullable identity readers are used where the column may be null: task, work code
            // category and code, fixed fee, updater and rejecter.
            LoadProperty(AssociatedTaskIdProperty,
                         reader.GetNullableIdentityField("TaskId", "TaskName"));

            LoadProperty(CategoryIdProperty,
                         reader.GetIdentityField("ExpenseCategoryId", "ExpenseCategoryName"));

            LoadProperty(ExpenseTypeProperty,
                         reader.GetIdentityField("ExpenseTypeId", "ExpenseTypeName"));

            LoadProperty(ExpenseIdProperty, reader.GetGuid("ExpenseId"));
            LoadProperty(CCFeedIdProperty, reader.GetGuid("CCFeedId"));

            LoadProperty(GlobalWorkgroupIdProperty,
                         reader.GetIdentityField("GlobalWorkgroupId", "GlobalWorkgroupName"));

            LoadProperty(WorkgroupIdProperty,
                         reader.GetIdentityField("WorkgroupId", "WorkgroupName"));

            LoadProperty(ResourceIdProperty,
                         reader.GetIdentityField("ResourceId", "ResourceName"));

            LoadProperty(DescriptionProperty, reader.GetString("Description"));
            LoadProperty(BillableProperty, reader.GetBoolean("Billable"));
            LoadProperty(ReimbursableExpenseProperty, reader.GetBoolean("ReimbursableExpense"));

            LoadProperty(ExpenseDateProperty, reader.GetSmartDate("ExpenseDate"));
            LoadProperty(QuantityProperty, reader.GetDecimal("Quantity"));
            LoadProperty(UnitPriceProperty, reader.GetDecimal("UnitPrice"));
            LoadProperty(ReasonProperty, reader.GetString("Reason"));
            LoadProperty(RejectedProperty, reader.GetBoolean("Rejected"));
            LoadProperty(RecoverableTaxIdProperty,
                         reader.GetNullableGuid("RecoverableTaxId"));
            LoadProperty(TaxAmountProperty, reader.GetNullableDecimal("TaxAmount"));

            LoadProperty(CurrencyCodeProperty,
                         reader.GetCodeField("CurrencyCode", "CurrencyCodeName"));

            LoadProperty(ExchangeRateProperty, reader.GetDecimal("ExchangeRate"));

            LoadProperty(WorkLocationGroupIdProperty,
                         reader.GetIdentityField("WorkLocationGroupId", "WorkLocationGroupName", "WorkLocationGroupAlternateName"));

            LoadProperty(WorkLocationIdProperty,
                         reader.GetIdentityField("WorkLocationId", "WorkLocationName", "WorkLocationAlternateName"));

            LoadProperty(WorkCodeCategoryIDProperty,
                         reader.GetNullableIdentityField("WorkCodeCategoryID", "WorkCodeCategoryName", "WorkCodecategoryAlternateName"));

            LoadProperty(WorkCodeIdProperty,
                         reader.GetNullableIdentityField("WorkCodeId", "WorkCodeName", "WorkCodeAlternateName"));

            LoadProperty(TaxDescriptionProperty, reader.GetString("TaxDescription"));
            LoadProperty(FixedFeeIdProperty, reader.GetNullableIdentityField("FixedFeeId", "Fixedfeedescription"));

            LoadProperty(BookedByResourceIdProperty,
                         reader.GetIdentityField("BookedByResourceId", "BookedByResourceName"));

            LoadProperty(AllLocationsProperty, reader.GetBoolean("AllLocations"));
            LoadProperty(AllWorkCodesProperty, reader.GetBoolean("AllWorkCodes"));
            LoadProperty(AllowExpenseOverrideProperty, reader.GetBoolean("AllowExpenseOveride"));
            LoadProperty(AllowExpenseLocOverrideProperty, reader.GetBoolean("AllowExpenseLocOverride"));
            LoadProperty(AllowNonProjectLocationsProperty, reader.GetBoolean("AllowNonProjectLocations"));

            // The def* values are read by id only, without name or alternate-name columns.
            LoadProperty(defWorkLocationGroupIdProperty,
                         reader.GetIdentityField("defWorkLocationGroupID"));

            LoadProperty(defWorkLocationIdProperty,
                         reader.GetIdentityField("defWorkLocationID"));

            LoadProperty(defWorkCodeCategoryIDProperty,
                        reader.GetNullableIdentityField("defWorkCodeCategoryID"));

            LoadProperty(defWorkCodeIdProperty,
                        reader.GetNullableIdentityField("defWorkCodeID"));
            LoadProperty(TaxPercentageProperty, reader.GetDecimal("TaxPercentage"));
            LoadProperty(ProjectStatusProperty, reader.GetString("ProjectStatus"));
            LoadProperty(BillingOfficeIdProperty, reader.GetGuid("BillingOfficeId"));
            LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
            LoadProperty(CreatedByProperty,
                         reader.GetIdentityField("CreatedBy", "CreatedByName"));

            LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
            LoadProperty(RejectedOnProperty, reader.GetSmartDate("RejectedOn"));

            LoadProperty(UpdatedByProperty,
                         reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName"));

            LoadProperty(RejectedByProperty,
                         reader.GetNullableIdentityField("RejectedBy", "RejectedByName"));

            LoadProperty(FedAuditProperty, reader.GetBoolean("FedAudit"));
            LoadProperty(ExpenseAmountProperty, reader.GetDecimal("ExpenseAmount"));
            LoadProperty(ExpenseTotalProperty, reader.GetDecimal("ExpenseTotal"));
            LoadProperty(FixedQuantityProperty, reader.GetBoolean("FixedQuantity"));
            LoadProperty(FixedUnitCostProperty, reader.GetBoolean("FixedUnitCost"));
            LoadProperty(EnableCurrencyProperty, reader.GetBoolean("EnableCurrency"));
            LoadProperty(AttachStatusProperty, Convert.ToInt16(reader.GetValue("AttachStatus")));
            LoadProperty(AttachmentRequiredProperty, reader.GetBoolean("AttachmentRequired"));
            LoadProperty(AttachmentThresholdProperty, reader.GetDecimal("AttachmentThreshold"));
            LoadProperty(AttachThresholdCurProperty, reader.GetString("AttachThresholdCurrency"));
            LoadProperty(AttachThresholdRateProperty, reader.GetDecimal("AttachThresholdRate"));
            LoadProperty(EditableProperty, reader.GetBoolean("Editable"));
            LoadProperty(CalculatedExchangeRateProperty, Math.Round(reader.GetDecimal("CalculatedExchangeRate"), 11));
            LoadProperty(CCExpenseAmountProperty, reader.GetDecimal("CCExpenseAmount"));

            LoadProperty(CCCurrencyCodeProperty,
                         reader.GetCodeField("CCCurrencycode", "CCCurrencycodename"));

            LoadProperty(CCExchangeRateProperty, reader.GetDecimal("CCExchangeRate"));
            LoadProperty(ApprovalStatusProperty, reader.GetString("ApprovalStatus"));
            LoadProperty(ApprovalStatusDescProperty, reader.GetString("ApprovalStatusDesc"));
            // ExpenseReportId and ExpenseReportNumber stay null for expenses that are not on a
            // report.
            LoadProperty(ExpenseReportIDProperty, reader.GetNullableGuid("ExpenseReportId"));
            LoadProperty(ExpenseReportNumberProperty, reader.GetNullableInt32("ExpenseReportNumber"));
            LoadProperty(BODescriptionProperty, reader.GetString("BODescription"));


            LoadProperty(FFBillingAmountProperty, reader.GetNullableDecimal("FFBillingAmount"));
            LoadProperty(FFBillingDateProperty, reader.GetSmartDate("FFBillingDate"));
            LoadProperty(FFDeliverableProperty, reader.GetString("FFDeliverable"));
        }

        #endregion

        #region " Child Insert "

        /// <summary>
        /// Inserts the expense through COM_AddExpense on the caller's transaction. Defaults are
        /// applied first so the saved values include them, CreatedBy is set from the logged-in
        /// user, and the audit row and child objects follow the insert.
        /// </summary>
        protected void Child_Insert(DbTransaction tx)
        {
            // The order matters: the work location is defaulted before AssignedTaxAmountDefault
            // runs, because the tax lookup uses the work location group and location.
            AssignedWorkLocationDefault();
            AssignedExchangeRateDefault();
            AssignedTaxAmountDefault();

            // GlobalContext["LoggedInUser"] must hold a Guid string. A missing entry throws
            // NullReferenceException and a malformed one throws FormatException, and either aborts
            // the save.
            LoadProperty(CreatedByProperty, new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            Database database = CPUtilities.CreateDatabase();
            using (DbCommand sqlCommand = CPUtilities.GetStoredProcCommand(database, "COM_AddExpense"))
            {
                // Setting both Connection and Transaction enlists the command in tx. SqlClient
                // rejects a command on a connection that has a pending local transaction when the
                // command's Transaction is not set.
                sqlCommand.Connection = tx.Connection;
                sqlCommand.Transaction = tx;

                database.AddInParameter(sqlCommand, "@ProjectId", DbType.Guid, ReadProperty(ProjectIdProperty).Id);
                database.AddInParameter(sqlCommand, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty).Id);
                database.AddInParameter(sqlCommand, "@CreatedBy", DbType.Guid, ReadProperty(CreatedByProperty).Id);

                database.AddInParameter(sqlCommand, "@ExpenseId", DbType.Guid, ReadProperty(ExpenseIdProperty));
                database.AddInParameter(sqlCommand, "@CategoryId", DbType.Guid, ReadProperty(CategoryIdProperty).Id);
                database.AddInParameter(sqlCommand, "@Description", DbType.String, ReadProperty(DescriptionProperty));
                database.AddInParameter(sqlCommand, "@Billable", DbType.Boolean, ReadProperty(BillableProperty));
                database.AddInParameter(sqlCommand, "@ExpenseDate", DbType.DateTime, ReadProperty(ExpenseDateProperty).DBValue);
                database.AddInParameter(sqlCommand, "@ExpenseType", DbType.Guid, ReadProperty(ExpenseTypeProperty).Id);
                database.AddInParameter(sqlCommand, "@Quantity", DbType.Decimal, ReadProperty(QuantityProperty));
                database.AddInParameter(sqlCommand, "@UnitPrice", DbType.Decimal, ReadProperty(UnitPriceProperty));
                database.AddInParameter(sqlCommand, "@RecoverableTaxId", DbType.Guid, ReadProperty(RecoverableTaxIdProperty));
                database.AddInParameter(sqlCommand, "@TaxAmount", DbType.Decimal, ReadProperty(TaxAmountProperty));

                database.AddInParameter(sqlCommand, "@CurrencyCode", DbType.AnsiString, ReadProperty(CurrencyCodeProperty).Id);
                database.AddInParameter(sqlCommand, "@ExchangeRate", DbType.Decimal, ReadProperty(ExchangeRateProperty));

                // @Editable is sent as true on every insert, whatever the Editable property holds.
                database.AddInParameter(sqlCommand, "@Editable", DbType.Boolean, true);
                database.AddInParameter(sqlCommand, "@SubmittedForApproval", DbType.Boolean, ReadProperty(SubmittedForApprovalProperty));

                database.AddInParameter(sqlCommand, "@WLGroupId", DbType.Guid, ReadProperty(WorkLocationGroupIdProperty).Id);
                database.AddInParameter(sqlCommand, "@WLocationId", DbType.Guid, ReadProperty(WorkLocationIdProperty).Id);
                database.AddInParameter(sqlCommand, "@WCategoryId", DbType.Guid, ReadProperty(WorkCodeCategoryIDProperty).Id);
                database.AddInParameter(sqlCommand, "@WCodeId", DbType.Guid, ReadProperty(WorkCodeIdProperty).Id);
                database.AddInParameter(sqlCommand, "@TaskId", DbType.Guid, ReadProperty(AssociatedTaskIdProperty).Id);
                database.AddInParameter(sqlCommand, "@FixedFeeId", DbType.Guid, ReadProperty(FixedFeeIdProperty).Id);

                database.AddInParameter(sqlCommand, "@CCFeedId", DbType.Guid, ReadProperty(CCFeedIdProperty));


                sqlCommand.ExecuteNonQuery();
            }

            // For FedAudit expenses, SaveHistory writes the audit row on a new connection of its
            // own, so that insert is not part of tx; INSERT mode records an empty trace.
            if (FedAudit)
            {
                SaveHistory("INSERT");
            }


            // update child objects
            FieldManager.UpdateChildren(tx);
        }

        /// <summary>
        /// Root-level insert: opens a connection, runs Child_Insert in a new transaction and
        /// commits. Any exception rolls back and is rethrown with throw;, keeping the stack trace,
        /// and the using block disposes the connection on both paths.
        /// </summary>
        protected override void DataPortal_Insert()
        {
            using (SqlConnection sqlConnection = (SqlConnection)CPUtilities.CreateDatabase().CreateConnection())
            {
                sqlConnection.Open();

                var tx = sqlConnection.BeginTransaction();
                try
                {
                    Child_Insert(tx);
                    tx.Commit();
                }
                catch (Exception)
                {
                    tx.Rollback();
                    throw;
                }

                sqlConnection.Close();
            }
        }

        #endregion

        #region " Child Update "

        /// <summary>
        /// Update counterpart of Child_Insert. It applies the same defaults in the same order and
        /// stamps UpdatedBy from the logged-in user. Unlike insert, COM_UpdateExpense also takes
        /// CustomerId and EngagementId, and it omits CCFeedId, Editable and SubmittedForApproval.
        /// </summary>
        protected void Child_Update(DbTransaction tx)
        {
            AssignedWorkLocationDefault();
            AssignedExchangeRateDefault();
            AssignedTaxAmountDefault();
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            Database database = CPUtilities.CreateDatabase();
            using (DbCommand sqlCommand = CPUtilities.GetStoredProcCommand(database, "COM_UpdateExpense"))
            {
                sqlCommand.Connection = tx.Connection;
                sqlCommand.Transaction = tx;

                database.AddInParameter(sqlCommand, "@ExpenseId", DbType.Guid, ReadProperty(ExpenseIdProperty));
                database.AddInParameter(sqlCommand, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).Id);

                database.AddInParameter(sqlCommand, "@CategoryId", DbType.Guid, ReadProperty(CategoryIdProperty).Id);
                database.AddInParameter(sqlCommand, "@Description", DbType.String, ReadProperty(DescriptionProperty));
                database.AddInParameter(sqlCommand, "@Billable", DbType.Boolean, ReadProperty(BillableProperty));
                database.AddInParameter(sqlCommand, "@ExpenseDate", DbType.DateTime, ReadProperty(ExpenseDateProperty).DBValue);
                database.AddInParameter(sqlCommand, "@ExpenseType", DbType.Guid, ReadProperty(ExpenseTypeProperty).Id);
                database.AddInParameter(sqlCommand, "@Quantity", DbType.Decimal, ReadProperty(QuantityProperty));
                database.AddInParameter(sqlCommand, "@UnitPrice", DbType.Decimal, ReadProperty(UnitPriceProperty));
                database.AddInParameter(sqlCommand, "@RecoverableTaxId", DbType.Guid, ReadProperty(RecoverableTaxIdProperty));
                database.AddInParameter(sqlCommand, "@TaxAmount", DbType.Decimal, ReadProperty(TaxAmountProperty));

                database.AddInParameter(sqlCommand, "@CurrencyCode", DbType.AnsiString, ReadProperty(CurrencyCodeProperty).Id);
                database.AddInParameter(sqlCommand, "@ExchangeRate", DbType.Decimal, ReadProperty(ExchangeRateProperty));

                database.AddInParameter(sqlCommand, "@WLGroupId", DbType.Guid, ReadProperty(WorkLocationGroupIdProperty).Id);
                database.AddInParameter(sqlCommand, "@WLocationId", DbType.Guid, ReadProperty(WorkLocationIdProperty).Id);
                database.AddInParameter(sqlCommand, "@WCategoryId", DbType.Guid, ReadProperty(WorkCodeCategoryIDProperty).Id);
                database.AddInParameter(sqlCommand, "@WCodeId", DbType.Guid, ReadProperty(WorkCodeIdProperty).Id);
                database.AddInParameter(sqlCommand, "@TaskId", DbType.Guid, ReadProperty(AssociatedTaskIdProperty).Id);

                database.AddInParameter(sqlCommand, "@CustomerId", DbType.Guid, ReadProperty(CustomerIdProperty).Id);
                database.AddInParameter(sqlCommand, "@EngagementId", DbType.Guid, ReadProperty(EngagementIdProperty).Id);
                database.AddInParameter(sqlCommand, "@FixedFeeId", DbType.Guid, ReadProperty(FixedFeeIdProperty).Id);
                database.AddInParameter(sqlCommand, "@ProjectId", DbType.Guid, ReadProperty(ProjectIdProperty).Id);

                sqlCommand.ExecuteNonQuery();
            }

            // UPDATE mode uses History or, when that is blank, CreateTraceHistory, which needs
            // OriginalValues from a fetch. As on insert, SaveHistory runs outside tx.
            if (FedAudit)
            {
                SaveHistory("UPDATE");
            }

            // update child objects
            FieldManager.UpdateChildren(tx);
        }

        /// <summary>
        /// Same connection, transaction and rollback pattern as DataPortal_Insert, running
        /// Child_Update instead.
        /// </summary>
        protected override void DataPortal_Update()
        {
            using (SqlConnection sqlConnection = (SqlConnection)CPUtilities.CreateDatabase().CreateConnection())
            {
                sqlConnection.Open();

                var tx = sqlConnection.BeginTransaction();
                try
                {
                    Child_Update(tx);
                    tx.Commit();
                }
                catch (Exception)
                {
                    tx.Rollback();
                    throw;
                }

                sqlConnection.Close();
            }
        }

        #endregion

        #region " Child Delete "

        /// <summary>
        /// Deleting a loaded object goes through the criteria-based delete, using its own
        /// ExpenseId.
        /// </summary>
        protected override void DataPortal_DeleteSelf()
        {
            DataPortal_Delete(new SingleCriteria<ExpenseEntity, Guid>(ExpenseId));
        }

        /// <summary>
        /// Refuses the delete when IsExpAddedToAnReport returns true, by throwing
        /// RecordNotDeletedWarning. Otherwise it runs DeleteExpenseById on its own connection with
        /// no transaction.
        /// </summary>
        protected void DataPortal_Delete(SingleCriteria<ExpenseEntity, Guid> criteria)
        {
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), true));
            //check if Expense not added to ER
            if (IsExpAddedToAnReport(criteria.Value))
            {
                // Cannot Delete
                throw new RecordNotDeletedWarning();
            }

            // then delete itself
            // Database {Read/Write} object
            Database database = CPUtilities.CreateDatabase();
            using (SqlConnection sqlConnection = (SqlConnection)database.CreateConnection())
            {
                sqlConnection.Open();

                using (DbCommand sqlCommand = CPUtilities.GetStoredProcCommand(database, "DeleteExpenseById"))
                {
                    sqlCommand.Connection = sqlConnection;

                    database.AddInParameter(sqlCommand, "@expenseid", DbType.Guid, criteria.Value);

                    sqlCommand.ExecuteNonQuery();
                }
                sqlConnection.Close();
            }
        }
        /// <summary>
        /// Returns false only when a row exists for the id with a null ExpenseReportID. An expense
        /// on a report returns true, and so does an id with no row, because cnt starts as true;
        /// DataPortal_Delete refuses in both cases.
        /// </summary>
        private static bool IsExpAddedToAnReport(Guid sExpenseId)
        {
            bool cnt = true;
            // Database {Read/Write} object
            Database database = CPUtilities.CreateDatabase();
            StringBuilder sb = new StringBuilder();
            sb.Append("SELECT ExpenseReportID FROM Expense where ExpenseId=@ExpenseId and ExpenseReportID is NULL");

            using (DbCommand sqlCommand = CPUtilities.GetSqlStringCommand(database, sb.ToString()))
            {
                database.AddInParameter(sqlCommand, "@ExpenseId", DbType.Guid, sExpenseId);

                using (CPSafeDataReader reader = new CPSafeDataReader(database.ExecuteReader(sqlCommand)))
                {
                    if (reader.Read())
                    {
                        cnt = false;
                    }
                }
            }
            return cnt;
        }
        /// <summary>
        /// Copies card-feed fields from another expense onto this one through the public setters,
        /// so each change goes through SetProperty and counts as an edit. Project, customer, work
        /// and tax-id fields are left untouched, and the method returns this so calls can be
        /// chained.
        /// </summary>
        public ExpenseEntity OverrideWithCreditCardFeedData(ExpenseEntity oCreditCardFeedEntity)
        {
            CCFeedId = oCreditCardFeedEntity.CCFeedId;
            ResourceId = oCreditCardFeedEntity.ResourceId;
            Description = oCreditCardFeedEntity.Description;
            ExpenseDate = oCreditCardFeedEntity.ExpenseDate;
            CategoryId = oCreditCardFeedEntity.CategoryId;
            ExpenseType = oCreditCardFeedEntity.ExpenseType;
            Quantity = oCreditCardFeedEntity.Quantity;
            UnitPrice = oCreditCardFeedEntity.UnitPrice;
            TaxAmount = oCreditCardFeedEntity.TaxAmount;
            CurrencyCode = oCreditCardFeedEntity.CurrencyCode;
            ExchangeRate = oCreditCardFeedEntity.ExchangeRate;
            FixedQuantity = oCreditCardFeedEntity.FixedQuantity;
            FixedUnitCost = oCreditCardFeedEntity.FixedUnitCost;
            CreatedOn = oCreditCardFeedEntity.CreatedOn;
            CreatedBy = oCreditCardFeedEntity.CreatedBy;
            ExpenseAmount = oCreditCardFeedEntity.ExpenseAmount;
            ExpenseTotal = oCreditCardFeedEntity.ExpenseTotal;
            EnableCurrency = oCreditCardFeedEntity.EnableCurrency;
            CCExpenseAmount = oCreditCardFeedEntity.CCExpenseAmount;
            CCCurrencyCode = oCreditCardFeedEntity.CCCurrencyCode;
            CCExchangeRate = oCreditCardFeedEntity.CCExchangeRate;

            return this;
        }
        #endregion

        #region" Static Functions"

        /// <summary>
        /// Holds the pair of flags from Fin_GetClosedPeriodDate. ExpenseDateRule treats 0 as not
        /// allowed and any other value as allowed.
        /// </summary>
        public class CutOffDatesResult
        {
            public short CreateRecord { get; set; }
            public short EditRecord { get; set; }

            public CutOffDatesResult(short createRecord, short editRecord)
            {
                this.CreateRecord = createRecord;
                this.EditRecord = editRecord;
            }
        }

        public static CutOffDatesResult checkCutoffDates(string sBoId, string sRid, string sType, string sDate)
        {
            // Database {Read/Write} object
            Database database = CPUtilities.CreateDatabase();
            using (DbCommand command = CPUtilities.GetStoredProcCommand(database, "Fin_GetClosedPeriodDate"))
            {
                // The string arguments are parsed back: new Guid throws FormatException for a
                // non-Guid string, and DateTime.Parse throws on a date it cannot read in the
                // current culture.
                database.AddInParameter(command, "@BillingOfficeId", DbType.Guid, new Guid(sBoId));
                database.AddInParameter(command, "@ResourceID", DbType.Guid, new Guid(sRid));
                database.AddInParameter(command, "@RecordType", DbType.String, sType);
                database.AddInParameter(command, "@Date", DbType.DateTime, DateTime.Parse(sDate));
                database.AddInParameter(command, "@Type", DbType.Int32, 2);

                using (CPSafeDataReader reader = new CPSafeDataReader(database.ExecuteReader(command)))
                {
                    if (reader.Read())
                    {
                        return new CutOffDatesResult(reader.GetInt16("CreateRecord"), reader.GetInt16("EditRecord"));
                    }
                }
            }
            // When no row comes back, the result is (1, 1), so the cutoff check passes by default.
            return new CutOffDatesResult(1, 1);
        }
        #endregion
        /// <summary>
        /// Writes one ExpenseAudit row with a new id, the expense id, a trace string, Reason as the
        /// details and BookedByResourceId as the author. The database supplies the timestamp
        /// through GETDATE().
        /// </summary>
        private void SaveHistory(string mode)
        {
            Database database = CPUtilities.CreateDatabase();
            var sb = new StringBuilder();
            sb.Append("INSERT INTO ExpenseAudit (ExpenseAuditId, ExpenseId,Trace,Details,CreatedBy,CreatedOn) VALUES(NEWID(),@expenseId,@Trace,@Details,@CreatedBy,GETDATE())");

            using (var sqlConnection = (SqlConnection)database.CreateConnection())
            {
                sqlConnection.Open();

                using (var sqlCommand = CPUtilities.GetSqlStringCommand(database, sb.ToString()))
                {
                    sqlCommand.Connection = sqlConnection;

                    database.AddInParameter(sqlCommand, "@expenseId", DbType.Guid, ExpenseId);
                    // Only INSERT and UPDATE add @Trace. With any other mode, the SQL refers to an
                    // undeclared parameter and ExecuteNonQuery throws.
                    switch (mode)
                    {
                        case "INSERT":
                            database.AddInParameter(sqlCommand, "@Trace", DbType.String, string.Empty);
                            break;
                        case "UPDATE":
                            // An explicit History takes precedence. A null, empty or whitespace
                            // History falls back to the computed comparison.
                            database.AddInParameter(sqlCommand, "@Trace", DbType.String, (!string.IsNullOrWhiteSpace(History) ? History : CreateTraceHistory()));
                            break;
                    }

                    database.AddInParameter(sqlCommand, "@Details", DbType.String, Reason);
                    database.AddInParameter(sqlCommand, "@CreatedBy", DbType.Guid, BookedByResourceId.Id);
                    sqlCommand.ExecuteNonQuery();
                }

                sqlConnection.Close();
            }
        }

        bool IsDate(string anyString, out DateTime resultDate)
        {
            // check the params
            if (anyString == null)
                anyString = "";
            bool result = true;
            try { resultDate = DateTime.Parse(anyString); }
            catch
            {
                resultDate = DateTime.MinValue;
                result = false;
            }
            return result;
        }

        /// <summary>
        /// Holds the snapshot of the tracked fields, keyed by name. SetupPropertyTracking fills it
        /// and CreateTraceHistory reads it; because it has a public setter, callers can replace it.
        /// </summary>
        public MobileDictionary<string, IDataField> OriginalValues { get; set; }
        /// <summary>
        /// This method is to setup fields defined in this method for tracking changes
        /// </summary>
        public void SetupPropertyTracking()
        {
            // Takes a snapshot of the fields that CreateTraceHistory compares. It is called at the
            // end of DefineFetch and in Child_Fetch. On objects created here, OriginalValues
            // stays null until this is called, and CreateTraceHistory would throw.
            OriginalValues = new MobileDictionary<string, IDataField>();
            // A null identity field is stored as an IdentityField holding Guid.Empty, so the casts
            // and .Id reads in CreateTraceHistory work. Any real value set later then differs and
            // is reported as a change.
            var customerIdField = ReadProperty(CustomerIdProperty) == null ? new DataField<IdentityField<Guid>>(new IdentityField<Guid>(Guid.Empty)) : new DataField<IdentityField<Guid>>(ReadProperty(CustomerIdProperty));
            OriginalValues.Add("CustomerId", customerIdField);
            var engagementIdField = ReadProperty(EngagementIdProperty) == null ? new DataField<IdentityField<Guid>>(new IdentityField<Guid>(Guid.Empty)) : new DataField<IdentityField<Guid>>(ReadProperty(EngagementIdProperty));
            OriginalValues.Add("EngagementId", engagementIdField);
            var projectIdField = ReadProperty(ProjectIdProperty) == null ? new DataField<IdentityField<Guid>>(new IdentityField<Guid>(Guid.Empty)) : new DataField<IdentityField<Guid>>(ReadProperty(ProjectIdProperty));
            OriginalValues.Add("ProjectId", projectIdField);

            // SmartDate, bool and decimal are value types, so the snapshot holds copies and later
            // edits do not alter it.
            var expensedateField = new DataField<SmartDate>(ReadProperty(ExpenseDateProperty));
            OriginalValues.Add("ExpenseDate", expensedateField);
            var categoryIdField = ReadProperty(CategoryIdProperty) == null ? new DataField<IdentityField<Guid>>(new IdentityField<Guid>(Guid.Empty)) : new DataField<IdentityField<Guid>>(ReadProperty(CategoryIdProperty));
            OriginalValues.Add("CategoryId", categoryIdField);
            var expenseTypeField = ReadProperty(ExpenseTypeProperty) == null ? new DataField<IdentityField<Guid>>(new IdentityField<Guid>(Guid.Empty)) : new DataField<IdentityField<Guid>>(ReadProperty(ExpenseTypeProperty));
            OriginalValues.Add("ExpenseType", expenseTypeField);
            var billableField = new DataField<bool>(ReadProperty(BillableProperty));
            OriginalValues.Add("Billable", billableField);

            // When CurrencyCode is null, the snapshot stores an IdentityField with an empty-string
            // code instead.
            var currencyCodeField = ReadProperty(CurrencyCodeProperty) == null ? new DataField<IdentityField<string>>(new IdentityField<string>(string.Empty)) : new DataField<IdentityField<string>>(ReadProperty(CurrencyCodeProperty));

            OriginalValues.Add("CurrencyCode", currencyCodeField);
            var quantityField = new DataField<decimal>(ReadProperty(QuantityProperty));

            OriginalValues.Add("Quantity", quantityField);
            var unitpriceField = new DataField<decimal>(ReadProperty(UnitPriceProperty));
            OriginalValues.Add("UnitPrice", unitpriceField);
            var descriptionField = new DataField<string>(ReadProperty(DescriptionProperty));
            OriginalValues.Add("Description", descriptionField);
            var taxAmountField = new DataField<decimal?>(ReadProperty(TaxAmountProperty));
            OriginalValues.Add("TaxAmount", taxAmountField);
        }

        /// <summary>
        /// This method creates history to be stored as trace.
        /// </summary>
        public string CreateTraceHistory()
        {
            // Builds a string of trace elements, one for each tracked field whose current value
            // differs from the snapshot. When nothing changed, the result is an empty string.
            var trace = new StringBuilder();
            // All captions are fetched in one call up front, and each branch picks its caption by
            // key.
            var pc = PageContentNameValueList.GetStrings(new[]
                                                        {
                                                            "47534",
                                                            "47535",
                                                            "47536",
                                                            "47537",
                                                            "47538",
                                                            "47539",
                                                            "47540",
                                                            "47541",
                                                            "47542",
                                                            "62401",
                                                            "47544",
                                                            "47545",
                                                            "47546"
                                                        });

            // For reference fields the ids are compared, and ExpenseCommand.GetCaption turns both
            // the old and the new id into display captions. These are HTML-encoded so names
            // containing quotes or angle brackets do not break the attribute.
            if (((IdentityField<Guid>)OriginalValues["CustomerId"].Value).Id != CustomerId.Id)
            {
                var description = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Customer").Description;
                trace.Append(string.Format("<trace name=\"Customer\" caption=\"{0}\" value=\"{1}\" newValue=\"{2}\"></trace>", pc.GetPageContentValue("47534", new[] { description }), HttpUtility.HtmlEncode(ExpenseCommand.GetCaption("Customer", ((IdentityField<Guid>)OriginalValues["CustomerId"].Value).Id).Caption), HttpUtility.HtmlEncode(ExpenseCommand.GetCaption("Customer", CustomerId.Id).Caption)));
            }

            if (((IdentityField<Guid>)OriginalValues["EngagementId"].Value).Id != EngagementId.Id)
            {
                var description = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Engagement").Description;
                trace.Append(string.Format("<trace name=\"Engagement\" caption=\"{0}\" value=\"{1}\" newValue=\"{2}\"></trace>", pc.GetPageContentValue("47534", new[] { description }), HttpUtility.HtmlEncode(ExpenseCommand.GetCaption("Engagement", ((IdentityField<Guid>)OriginalValues["EngagementId"].Value).Id).Caption), HttpUtility.HtmlEncode(ExpenseCommand.GetCaption("Engagement", EngagementId.Id).Caption)));
            }

            if (((IdentityField<Guid>)OriginalValues["ProjectId"].Value).Id != ProjectId.Id)
            {
                trace.Append(string.Format("<trace name=\"Project\" caption=\"{0}\" value=\"{1}\" newValue=\"{2}\"></trace>", pc.GetPageContentValue("47535"), HttpUtility.HtmlEncode(ExpenseCommand.GetCaption("Project", ((IdentityField<Guid>)OriginalValues["ProjectId"].Value).Id).Caption), HttpUtility.HtmlEncode(ExpenseCommand.GetCaption("Project", ProjectId.Id).Caption)));
            }

            // SmartDate is compared by value. The old and new dates are written in their default
            // string form and are not encoded.
            if ((SmartDate)OriginalValues["ExpenseDate"].Value != ExpenseDate)
            {
                trace.Append(string.Format("<trace name=\"Date\" caption=\"{0}\" value=\"{1}\" newValue=\"{2}\"></trace>", pc.GetPageContentValue("47536"), OriginalValues["ExpenseDate"].Value, ExpenseDate));
            }

            if (((IdentityField<Guid>)OriginalValues["CategoryId"].Value).Id != CategoryId.Id)
            {
                trace.Append(string.Format("<trace name=\"Category\" caption=\"{0}\" value=\"{1}\" newValue=\"{2}\"></trace>", pc.GetPageContentValue("47537"), HttpUtility.HtmlEncode(ExpenseCommand.GetCaption("ExpenseCategory", ((IdentityField<Guid>)OriginalValues["CategoryId"].Value).Id).Caption), HttpUtility.HtmlEncode(ExpenseCommand.GetCaption("ExpenseCategory", CategoryId.Id).Caption)));
            }

            if (((IdentityField<Guid>)OriginalValues["ExpenseType"].Value).Id != ExpenseType.Id)
            {
                trace.Append(string.Format("<trace name=\"Type\" caption=\"{0}\" value=\"{1}\" newValue=\"{2}\"></trace>", pc.GetPageContentValue("47538"), HttpUtility.HtmlEncode(ExpenseCommand.GetCaption("ExpenseType", ((IdentityField<Guid>)OriginalValues["ExpenseType"].Value).Id).Caption), HttpUtility.HtmlEncode(ExpenseCommand.GetCaption("ExpenseType", ExpenseType.Id).Caption)));
            }

            // The old Billable value is written as one of two page-content strings, while the new
            // value is the raw bool, so the two attributes use different formats.
            if ((bool)OriginalValues["Billable"].Value != Billable)
            {
                trace.Append(string.Format("<trace name=\"Billable\" caption=\"{0}\" value=\"{1}\" newValue=\"{2}\"></trace>", pc.GetPageContentValue("47539"), ((bool)OriginalValues["Billable"].Value ? pc.GetPageContentValue("47545") : pc.GetPageContentValue("47546")), Billable));
            }

            // Currency is compared by .Text. The old caption is looked up by the old Text, while
            // the new caption uses the current .Id.
            if (((IdentityField<string>)OriginalValues["CurrencyCode"].Value).Text != CurrencyCode.Text)
            {
                trace.Append(string.Format("<trace name=\"Currency\" caption=\"{0}\" value=\"{1}\" newValue=\"{2}\"></trace>", pc.GetPageContentValue("47540"), ExpenseCommand.GetCaption("Currency", ((IdentityField<string>)OriginalValues["CurrencyCode"].Value).Text).Caption, ExpenseCommand.GetCaption("Currency", CurrencyCode.Id).Caption));
            }

            // Example: Quantity fetched as 2 and edited to 3 appends an element named Quantity
            // with value 2 and newValue 3. Decimal equality means a change from 2 to 2.00 adds
            // nothing.
            if ((decimal)OriginalValues["Quantity"].Value != Quantity)
            {
                trace.Append(string.Format("<trace name=\"Quantity\" caption=\"{0}\" value=\"{1}\" newValue=\"{2}\"></trace>", pc.GetPageContentValue("47541"), OriginalValues["Quantity"].Value, Quantity));
            }

            if ((decimal)OriginalValues["UnitPrice"].Value != UnitPrice)
            {
                trace.Append(string.Format("<trace name=\"UnitPrice\" caption=\"{0}\" value=\"{1}\" newValue=\"{2}\"></trace>", pc.GetPageContentValue("47542"), OriginalValues["UnitPrice"].Value, UnitPrice));
            }

            // This is a nullable comparison: null to 5 counts as a change, while null to null does
            // not.
            if ((decimal?)OriginalValues["TaxAmount"].Value != TaxAmount)
            {
                trace.Append(string.Format("<trace name=\"TaxAmount\" caption=\"{0}\" value=\"{1}\" newValue=\"{2}\"></trace>", pc.GetPageContentValue("62401"), OriginalValues["TaxAmount"].Value, TaxAmount));
            }

            // Description is compared with string inequality, so null and empty count as
            // different. Both values are HTML-encoded before they go into the attributes.
            if ((string)OriginalValues["Description"].Value != Description)
            {
                trace.Append(string.Format("<trace name=\"Description\" caption=\"{0}\" value=\"{1}\" newValue=\"{2}\"></trace>", pc.GetPageContentValue("47544"), HttpUtility.HtmlEncode((string)OriginalValues["Description"].Value), HttpUtility.HtmlEncode(Description)));
            }

            return trace.ToString();
        }

        /// <summary>
        /// Takes the tax part out of a tax-inclusive amount as amount × p / (100 + p). The divisor
        /// is rounded to 4 places, the ratio to 8 and the result to cents, all away from zero.
        /// Example: p 10, Quantity 2, UnitPrice 55 give the ratio 10/110 = 0.0909090909…, which
        /// rounds to 0.09090909; 110 × that is 9.9999999, which rounds to 10.00.
        /// </summary>
        private decimal calTaxAmount(decimal percentage, decimal quantity, decimal unitPrice)
        {
            var ratio = (percentage / Math.Round((percentage + 100), 4, MidpointRounding.AwayFromZero));
            var roundedRatio = Math.Round(ratio, 8, MidpointRounding.AwayFromZero);
            var unroundedTaxAmount = (quantity * unitPrice * roundedRatio);
            return Math.Round(unroundedTaxAmount, 2, MidpointRounding.AwayFromZero);
        }

        /// <summary>
        /// Applies the project's work defaults before a save. When ExpenseCommand finds no defaults
        /// for the project and resource, the entity is left unchanged.
        /// </summary>
        private void AssignedWorkLocationDefault()
        {
            var workLocDefaults = ExpenseCommand.GetWorkLocationAndCategoryDefaults(ReadProperty(ProjectIdProperty).Id, ReadProperty(ResourceIdProperty).Id);
            if (!workLocDefaults.Found)
            {
                return;
            }

            // Billable follows the project value unless the project allows an expense override.
            // The inequality test skips SetProperty when the value already matches.
            if (!workLocDefaults.AllowExpenseOveride && (workLocDefaults.Billable != ReadProperty(BillableProperty)))
            {
                SetProperty(BillableProperty, workLocDefaults.Billable);
            }

            // Without location override, both location fields are replaced by the defaults; with
            // override, each is filled only when empty. Example: override allowed, group empty and
            // location set means only the group is defaulted.
            if (!workLocDefaults.AllowExpenseLocOverride || ReadProperty(WorkLocationGroupIdProperty).Id == Guid.Empty)
            {
                SetProperty(WorkLocationGroupIdProperty, new IdentityField<Guid>(workLocDefaults.WorklocationGroupId));
            }

            if (!workLocDefaults.AllowExpenseLocOverride || ReadProperty(WorkLocationIdProperty).Id == Guid.Empty)
            {
                SetProperty(WorkLocationIdProperty, new IdentityField<Guid>(workLocDefaults.WorklocationId));
            }
        }

        /// <summary>
        /// Forces ExchangeRate to 1 when the expense is in the resource's base currency, using an
        /// exact, case-sensitive string comparison. Other currencies keep the entered rate.
        /// </summary>
        private void AssignedExchangeRateDefault()
        {
            var baseCurrency = ResourceInformation.GetResourceInformation(ReadProperty(ResourceIdProperty).Id).BaseCurrency;
            if (ReadProperty(CurrencyCodeProperty).Id == baseCurrency && ReadProperty(ExchangeRateProperty) != 1)
            {
                SetProperty(ExchangeRateProperty, 1M);
            }
        }


        /// <summary>
        /// Fills TaxAmount on save when the tax defaults have a recoverable tax id and use
        /// auto-calculation. A tax amount that is already present is written back unchanged.
        /// </summary>
        private void AssignedTaxAmountDefault()
        {
            var data = ExpenseCommand.GetExpenseTax(ReadProperty(WorkLocationGroupIdProperty).Id, ReadProperty(WorkLocationIdProperty).Id, ReadProperty(CategoryIdProperty).Id, ReadProperty(ExpenseTypeProperty).Id,
                                                      (DateTime)ReadProperty(ExpenseDateProperty));

            // A default without a tax id leaves the tax untouched. This method never sets
            // RecoverableTaxId itself.
            if (data.RecoverableTaxId == Guid.Empty) { return; }

            // When AutoCal is false, TaxAmount is left as it is, whether null or not.
            if (data.AutoCal)
            {
                // if it is add new record, then recalc the tax amount
                // if it is edit, it is possible that user make change on the fields, then just keep
                SetProperty(TaxAmountProperty, !ReadProperty(TaxAmountProperty).HasValue
                                                ? calTaxAmount(data.Percentage, ReadProperty(QuantityProperty), ReadProperty(UnitPriceProperty))
                    : ReadProperty(TaxAmountProperty));
            }
        }

    }
}
