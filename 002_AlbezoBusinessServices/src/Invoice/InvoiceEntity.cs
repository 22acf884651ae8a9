using System;

using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.MetaDataV2;
using Newtonsoft.Json;
using Csla.Core;

namespace Albezo.BusinessServices.Invoice
{
  /// <summary>
  /// Business Entity class that represents
  /// a Invoices with an editable interface.
  /// </summary>
  [Serializable()]
  public partial class InvoiceEntity : CPBusinessBase<InvoiceEntity>, IMetadata
  {
    #region  Business Properties And Methods

    /// <summary>
    /// Retrieve the Metadata for this Business Object
    /// </summary>
    public MetaDataEntityList MetaData
    {
      // A new MetadataCache is created on every read, and the metadata is looked up by the class
      // name. Renaming the class changes the lookup key.
      get { return new MetadataCache().Get(nameof(InvoiceEntity)); }
    }

    /// <summary>
    /// CPRowID field (read only)
    /// </summary>
    public long CPRowID
    {
      // Read-only properties have no setter here, so callers cannot change these values through
      // this class.
      get { return GetProperty(CPRowIDProperty); }
    }

    /// <summary>
    /// Customer Name field
    /// </summary>
    public IdentityField<Guid> CustomerID
    {
      get { return GetProperty(CustomerIDProperty); }
    }

    /// <summary>
    /// Engagement Code field
    /// </summary>
    public IdentityField<Guid> EngagementID
    {
      get { return GetProperty(EngagementIDProperty); }
    }

    /// <summary>
    /// Billing Office field
    /// </summary>
    public IdentityField<Guid> BillingOfficeID
    {
      get { return GetProperty(BillingOfficeIDProperty); }
    }

    /// <summary>
    /// Invoice ID field
    /// </summary>
    public Guid InvoiceID
    {
      get { return GetProperty(InvoiceIDProperty); }
    }

    /// <summary>
    /// Invoice Format field
    /// </summary>
    public IdentityField<Guid> InvoiceFormatId
    {
      get { return GetProperty(InvoiceFormatIdProperty); }
      // SetProperty runs authorization and validation rules, marks the object dirty, and raises
      // PropertyChanged. Going around it skips all of these.
      set { SetProperty(InvoiceFormatIdProperty, value); }
    }

    /// <summary>
    /// Invoice Number field
    /// </summary>
    public string DisplayInvoiceID
    {
      get { return GetProperty(DisplayInvoiceIDProperty); }
      set { SetProperty(DisplayInvoiceIDProperty, value); }
    }

    /// <summary>
    /// Description field
    /// </summary>
    public string Description
    {
      get { return GetProperty(DescriptionProperty); }
      set { SetProperty(DescriptionProperty, value); }
    }

    /// <summary>
    /// Updates field
    /// </summary>
    public string Updates
    {
      get { return GetProperty(UpdatesProperty); }
      set { SetProperty(UpdatesProperty, value); }
    }

    /// <summary>
    /// History In Details field (read only)
    /// </summary>
    public string HistoryInDetails
    {
      get { return GetProperty(HistoryInDetailsProperty); }
    }

    /// <summary>
    /// Status field (read only)
    /// </summary>
    public IdentityField<string> Status
    {
      get { return GetProperty(StatusProperty); }
    }

    /// <summary>
    /// Status Change Date field
    /// </summary>
    public SmartDate StatusChangeDate
    {
      // This property is exposed read-only, even though the summary does not say so.
      get { return GetProperty(StatusChangeDateProperty); }
    }

    /// <summary>
    /// Status Changed By field
    /// </summary>
    public IdentityField<Guid?> StatusChangedBy
    {
      get { return GetProperty(StatusChangedByProperty); }
    }

    /// <summary>
    /// Invoice Date field
    /// </summary>
    public SmartDate InvoiceDate
    {
      get { return GetProperty(InvoiceDateProperty); }
      set { SetProperty(InvoiceDateProperty, value); }
    }

    /// <summary>
    /// Invoice Currency field (read only)
    /// </summary>
    public IdentityField<string> InvoiceCurrency
    {
      get { return GetProperty(InvoiceCurrencyProperty); }
    }

    /// <summary>
    /// Exchange Applied field
    /// </summary>
    public string ExchangeApplied
    {
      get { return GetProperty(ExchangeAppliedProperty); }
      set { SetProperty(ExchangeAppliedProperty, value); }
    }

    /// <summary>
    /// Time Total field
    /// </summary>
    public decimal TimeTotal
    {
      get { return GetProperty(TimeTotalProperty); }
      set { SetProperty(TimeTotalProperty, value); }
    }

    /// <summary>
    /// Write Up and Off (Time) field
    /// </summary>
    public decimal WOTimeTotal
    {
      get { return GetProperty(WOTimeTotalProperty); }
      set { SetProperty(WOTimeTotalProperty, value); }
    }

    /// <summary>
    /// Time Total Adjustment field
    /// </summary>
    public decimal TimeTotalAdj
    {
      get { return GetProperty(TimeTotalAdjProperty); }
      set { SetProperty(TimeTotalAdjProperty, value); }
    }

    /// <summary>
    /// Expense Total field
    /// </summary>
    public decimal ExpenseTotal
    {
      get { return GetProperty(ExpenseTotalProperty); }
      set { SetProperty(ExpenseTotalProperty, value); }
    }

    /// <summary>
    /// Write Up and Off (Expense) field
    /// </summary>
    public decimal WOExpenseTotal
    {
      get { return GetProperty(WOExpenseTotalProperty); }
      set { SetProperty(WOExpenseTotalProperty, value); }
    }

    /// <summary>
    /// Expense Total Adjustment field
    /// </summary>
    public decimal ExpenseTotalAdj
    {
      get { return GetProperty(ExpenseTotalAdjProperty); }
      set { SetProperty(ExpenseTotalAdjProperty, value); }
    }

    /// <summary>
    /// Fixed Fee Total field
    /// </summary>
    public decimal FixedFeeTotal
    {
      get { return GetProperty(FixedFeeTotalProperty); }
      set { SetProperty(FixedFeeTotalProperty, value); }
    }

    /// <summary>
    /// Write Up and Off (Item) field
    /// </summary>
    public decimal AdditionalItemsTotal
    {
      get { return GetProperty(AdditionalItemsTotalProperty); }
      set { SetProperty(AdditionalItemsTotalProperty, value); }
    }

    /// <summary>
    /// Additional Items Adjustment field
    /// </summary>
    public decimal AdditionalItemsAdj
    {
      get { return GetProperty(AdditionalItemsAdjProperty); }
      set { SetProperty(AdditionalItemsAdjProperty, value); }
    }


    /// <summary>
    /// Total Discount field
    /// </summary>
    public decimal TotalAdj
    {
      get { return GetProperty(TotalAdjProperty); }
      set { SetProperty(TotalAdjProperty, value); }
    }

    /// <summary>
    /// Invoice Total field
    /// </summary>
    public decimal InvoiceTotal
    {
      get { return GetProperty(InvoiceTotalProperty); }
      set { SetProperty(InvoiceTotalProperty, value); }
    }

    /// <summary>
    /// Paid field (read only)
    /// </summary>
    public bool Paid
    {
      get { return GetProperty(PaidProperty); }
    }

    /// <summary>
    /// Reason field
    /// </summary>
    public string StatusChangeReason
    {
      get { return GetProperty(StatusChangeReasonProperty); }
      set { SetProperty(StatusChangeReasonProperty, value); }
    }

    /// <summary>
    /// Use Address field
    /// </summary>
    public int UseAddress
    {
      get { return GetProperty(UseAddressProperty); }
      set { SetProperty(UseAddressProperty, value); }
    }

    /// <summary>
    /// Support Total field
    /// </summary>
    public decimal SupportTotal
    {
      get { return GetProperty(SupportTotalProperty); }
      set { SetProperty(SupportTotalProperty, value); }
    }
    /// <summary>
    /// Write Up and Off(Support) field
    /// </summary>
    public decimal WOSupportTotal
    {
      get { return GetProperty(WOSupportTotalProperty); }
      set { SetProperty(WOSupportTotalProperty, value); }
    }
    /// <summary>
    /// Support Total Adjustment field
    /// </summary>
    public decimal SupportTotalAdj
    {
      get { return GetProperty(SupportTotalAdjProperty); }
      set { SetProperty(SupportTotalAdjProperty, value); }
    }

    /// <summary>
    /// Product Total field
    /// </summary>
    public decimal ProductTotal
    {
      get { return GetProperty(ProductTotalProperty); }
      set { SetProperty(ProductTotalProperty, value); }
    }

    /// <summary>
    /// Write Up and Off (Product) field
    /// </summary>
    public decimal WOProductTotal
    {
      get { return GetProperty(WOProductTotalProperty); }
      set { SetProperty(WOProductTotalProperty, value); }
    }

    /// <summary>
    /// Entry Date field
    /// </summary>
    public SmartDate CreatedOn
    {
      get { return GetProperty(CreatedOnProperty); }
      set { SetProperty(CreatedOnProperty, value); }
    }

    /// <summary>
    /// Created By field
    /// </summary>
    public IdentityField<Guid> CreatedBy
    {
      get { return GetProperty(CreatedByProperty); }
      set { SetProperty(CreatedByProperty, value); }
    }

    /// <summary>
    /// Updated On field
    /// </summary>
    public SmartDate UpdatedOn
    {
      get { return GetProperty(UpdatedOnProperty); }
      set { SetProperty(UpdatedOnProperty, value); }
    }

    /// <summary>
    /// Updated By field
    /// </summary>
    public IdentityField<Guid?> UpdatedBy
    {
      get { return GetProperty(UpdatedByProperty); }
      set { SetProperty(UpdatedByProperty, value); }
    }

    /// <summary>
    /// Deleted field
    /// </summary>
    public bool Deleted
    {
      get { return GetProperty(DeletedProperty); }
      set { SetProperty(DeletedProperty, value); }
    }

    /// <summary>
    /// Include Overtime field
    /// </summary>
    public bool IncludeOvertime
    {
      get { return GetProperty(IncludeOvertimeProperty); }
    }

    /// <summary>
    /// Overtime Percentage field
    /// </summary>
    public decimal OvertimePercentage
    {
      get { return GetProperty(OvertimePercentageProperty); }
    }

    /// <summary>
    /// Project Billing Contact field
    /// </summary>
    public bool ProjectBillingContact
    {
      get { return GetProperty(ProjectBillingContactProperty); }
      set { SetProperty(ProjectBillingContactProperty, value); }
    }

    /// <summary>
    /// Work Performed For field
    /// </summary>
    public IdentityField<Guid> WorkPerformedFor
    {
      get { return GetProperty(WorkPerformedForProperty); }
      set { SetProperty(WorkPerformedForProperty, value); }
    }

    /// <summary>
    /// Billing Contact field
    /// </summary>
    public IdentityField<Guid> BillingContactId
    {
      get { return GetProperty(BillingContactIdProperty); }
      set { SetProperty(BillingContactIdProperty, value); }
    }

    /// <summary>
    /// Old Tax field
    /// </summary>
    public bool OldTax
    {
      get { return GetProperty(OldTaxProperty); }
    }

    /// <summary>
    /// Html Text field
    /// </summary>
    public string HtmlText
    {
      get { return GetProperty(HtmlTextProperty); }
    }

    /// <summary>
    /// Language field
    /// </summary>
    public string Language
    {
      get { return GetProperty(LanguageProperty); }
    }

    /// <summary>
    /// Tax Exempt field
    /// </summary>
    public bool TaxExempt
    {
      get { return GetProperty(TaxExemptProperty); }
    }

    /// <summary>
    /// Split Billing Percent field
    /// </summary>
    public decimal SplitBillingPercent
    {
      get { return GetProperty(SplitBillingPercentProperty); }
    }

    /// <summary>
    /// Payment Due Date field
    /// </summary>
    public SmartDate PaymentDueDate
    {
      get { return GetProperty(PaymentDueDateProperty); }
      set { SetProperty(PaymentDueDateProperty, value); }
    }

    /// <summary>
    /// Invoice Posting Date field
    /// </summary>
    public SmartDate InvoicePostingDate
    {
      get { return GetProperty(InvoicePostingDateProperty); }
      set { SetProperty(InvoicePostingDateProperty, value); }
    }

    /// <summary>
    /// Remit To Id field
    /// </summary>
    public IdentityField<Guid> RemitToAddress
    {
      get { return GetProperty(RemitToAddressProperty); }
      set { SetProperty(RemitToAddressProperty, value); }
    }

    /// <summary>
    /// Calculate Tax on Record Date field
    /// </summary>
    public bool TaxOnRecordDate
    {
      get { return GetProperty(TaxOnRecordDateProperty); }
      set { SetProperty(TaxOnRecordDateProperty, value); }
    }

    /// <summary>
    /// Tax Total field
    /// </summary>
    public decimal TaxTotal
    {
      get { return GetProperty(TaxTotalProperty); }
      set { SetProperty(TaxTotalProperty, value); }
    }

    /// <summary>
    /// Billing Type field
    /// </summary>
    public IdentityField<string> BillingType
    {
      get { return GetProperty(BillingTypeProperty); }
    }

    /// <summary>
    /// Expense Percentage field
    /// </summary>
    public decimal ExpensePercentage
    {
      get { return GetProperty(ExpensePercentageProperty); }
    }

    /// <summary>
    /// Expense Billing Type field
    /// </summary>
    public string ExpenseBillingType
    {
      get { return GetProperty(ExpenseBillingTypeProperty); }
    }

    /// <summary>
    /// Invoice Maximum Amount field
    /// </summary>
    public decimal? MaximumAmount
    {
      // This can be null, so callers must handle the case where there is no value rather than
      // treating it as zero.
      get { return GetProperty(MaximumAmountProperty); }
    }

    /// <summary>
    /// Invoice Maximum field
    /// </summary>
    public bool InvoiceMaximum
    {
      get { return GetProperty(InvoiceMaximumProperty); }
    }

    /// <summary>
    /// FedAudit field
    /// </summary>
    public bool FedAudit
    {
      get { return GetProperty(FedAuditProperty); }
    }

    /// <summary>
    /// Prevent Tax Changes field
    /// </summary>
    public bool PreventTaxChanges
    {
      get { return GetProperty(PreventTaxChangesProperty); }
    }

    /// <summary>
    /// Write Ups and Off field
    /// </summary>
    public string OtherBillingInformation
    {
      get { return GetProperty(OtherBillingInformationProperty); }
    }

    /// <summary>
    /// Payment's Terms field
    /// </summary>
    public string PaymentsTerms
    {
      get { return GetProperty(PaymentsTermsProperty); }
    }

    /// <summary>
    /// Due Date Calc field (read only)
    /// </summary>
    public int DueDateCalc
    {
      get { return GetProperty(DueDateCalcProperty); }
    }

    /// <summary>
    /// Prevent Invoice Date Changes field
    /// </summary>
    public bool PreventInvoiceDateChanges
    {
      get { return GetProperty(PreventInvoiceDateChangesProperty); }
    }

    /// <summary>
    /// Invoice Modifications Disabled field
    /// </summary>
    public bool PreventInvoiceModifications
    {
      get { return GetProperty(PreventInvoiceModificationsProperty); }
    }

    /// <summary>
    /// Add the specified item to the invoice? field
    /// </summary>
    public bool AdditionalItem
    {
      get { return GetProperty(AdditionalItemProperty); }
    }

    /// <summary>
    /// Due Date Changes Disabled field
    /// </summary>
    public bool PreventPaymentDueDateChange
    {
      get { return GetProperty(PreventPaymentDueDateChangeProperty); }
    }

    /// <summary>
    /// Prevent Invoice distribution changes field
    /// </summary>
    public bool PreventInvoiceDistribution
    {
      get { return GetProperty(PreventInvoiceDistributionProperty); }
    }

    /// <summary>
    /// No Write-ups and Off field
    /// </summary>
    public bool PreventWriteUps
    {
      get { return GetProperty(PreventWriteUpsProperty); }
    }

    /// <summary>
    /// Main Engagement field
    /// </summary>
    public Guid MainEngagementId
    {
      get { return GetProperty(MainEngagementIdProperty); }
    }

    /// <summary>
    /// Split Bill field
    /// </summary>
    public bool SplitBilling
    {
      get { return GetProperty(SplitBillingProperty); }
    }

    /// <summary>
    /// Main Contact field
    /// </summary>
    public Guid MainContactId
    {
      get { return GetProperty(MainContactIdProperty); }
    }

    /// <summary>
    /// Print Date field
    /// </summary>
    public SmartDate PrintDate
    {
      get { return GetProperty(PrintDateProperty); }
    }

    /// <summary>
    /// Printed By field
    /// </summary>
    public IdentityField<Guid?> PrintedBy
    {
      get { return GetProperty(PrintedByProperty); }
    }

    /// <summary>
    /// Additional Comments/Remarks/History field
    /// </summary>
    public string SubmitComments
    {
      get { return GetProperty(SubmitCommentsProperty); }
      set { SetProperty(SubmitCommentsProperty, value); }
    }

    /// <summary>
    /// Use daily exchange rates for all charges field
    /// </summary>
    public bool UseBODailyConversion
    {
      get { return GetProperty(UseBODailyConversionProperty); }
    }

    /// <summary>
    /// Group by Project, Resource, and Rate field
    /// </summary>
    public bool GroupByProjectResourceAndRate
    {
      get { return GetProperty(GroupByProjectResourceAndRateProperty); }
    }

    /// <summary>
    /// Use Expense Report (or Time Entry) Currency field
    /// </summary>
    public bool UseExpenseReportCurrency
    {
      get { return GetProperty(UseExpenseReportCurrencyProperty); }
      set { SetProperty(UseExpenseReportCurrencyProperty, value); }
    }

    /// <summary>
    /// Calculate Taxes on sum of items/adjustments field
    /// </summary>
    public bool TaxOnSum
    {
      get { return GetProperty(TaxOnSumProperty); }
      set { SetProperty(TaxOnSumProperty, value); }
    }

    /// <summary>
    /// Taxable Amount field
    /// </summary>
    public decimal TaxableAmount
    {
      get { return GetProperty(TaxableAmountProperty); }
      set { SetProperty(TaxableAmountProperty, value); }
    }

    /// <summary>
    /// Enable Posting Date Changes for Non-Draft Invoices field
    /// </summary>
    public bool AllowPostingDateChangeOnNonDraftInv
    {
      get { return GetProperty(AllowPostingDateChangeOnNonDraftInvProperty); }
    }

    /// <summary>
    /// Allow editing of additional item fields field
    /// </summary>
    public bool AllowItemsDescriptionChange
    {
      get { return GetProperty(AllowItemsDescriptionChangeProperty); }
    }

    /// <summary>
    /// Contract Limit for All Items amount field
    /// </summary>
    public string ContractLimitAllItemsAmount
    {
      // The contract limits are strings, not numbers, so a caller must parse them before comparing
      // amounts.
      get { return GetProperty(ContractLimitAllItemsAmountProperty); }
    }

    /// <summary>
    /// Contract Limit for Time amount field
    /// </summary>
    public string ContractLimitTimeAmount
    {
      get { return GetProperty(ContractLimitTimeAmountProperty); }
    }

    /// <summary>
    /// Contract Limit for Time effort field
    /// </summary>
    public string ContractLimitTimeEffort
    {
      get { return GetProperty(ContractLimitTimeEffortProperty); }
    }

    /// <summary>
    /// Contract Limit for Request Time amount field
    /// </summary>
    public string ContractLimitRequestTimeAmount
    {
      get { return GetProperty(ContractLimitRequestTimeAmountProperty); }
    }

    /// <summary>
    /// Contract Limit for Request Time effort field
    /// </summary>
    public string ContractLimitRequestTimeEffort
    {
      get { return GetProperty(ContractLimitRequestTimeEffortProperty); }
    }

    /// <summary>
    /// Contract Limit for Products amount field
    /// </summary>
    public string ContractLimitProductAmount
    {
      get { return GetProperty(ContractLimitProductAmountProperty); }
    }

    /// <summary>
    /// Contract Limit for Products quantity field
    /// </summary>
    public string ContractLimitProductQuantity
    {
      get { return GetProperty(ContractLimitProductQuantityProperty); }
    }

    /// <summary>
    /// Contract Limit for Expenses amount field
    /// </summary>
    public string ContractLimitExpenseAmount
    {
      get { return GetProperty(ContractLimitExpenseAmountProperty); }
    }

    /// <summary>
    /// Contract Limit for Expenses quantity field
    /// </summary>
    public string ContractLimitExpenseQuantity
    {
      get { return GetProperty(ContractLimitExpenseQuantityProperty); }
    }

    /// <summary>
    /// Contract Limit for Fixed Fees amount field
    /// </summary>
    public string ContractLimitFixedFeeAmount
    {
      get { return GetProperty(ContractLimitFixedFeeAmountProperty); }
    }

    /// <summary>
    /// Contract Limit for Additional Items amount field
    /// </summary>
    public string ContractLimitAdditionalItemsAmount
    {
      get { return GetProperty(ContractLimitAdditionalItemsAmountProperty); }
    }

    /// <summary>
    /// Select time with FixedFee
    /// </summary>
    public bool SelectTimeWithFixedFee
    {
      get { return GetProperty(SelectTimeWithFixedFeeProperty); }
    }

    /// <summary>
    /// Invoice Language field
    /// </summary>
    public IdentityField<string> InvoiceLanguage
    {
      // The backing field name starts with a lowercase letter, unlike the other property fields,
      // so search for it by exact case.
      get { return GetProperty(invoiceLanguageProperty); }
      set { SetProperty(invoiceLanguageProperty, value); }
    }

    /// <summary>
    /// Save Time XML  for Edit mode
    /// </summary>
    public string SaveTimeXML
    {
      // This holds the saved selection as text for edit mode. It is a plain string field, so no
      // structure is checked when it is set.
      get { return GetProperty(SaveTimeXMLProperty); }
      set { SetProperty(SaveTimeXMLProperty, value); }
    }

    /// <summary>
    /// Save Request Time XML  for Edit mode
    /// </summary>
    public string SaveRequestTimeXML
    {
      get { return GetProperty(SaveRequestTimeXMLProperty); }
      set { SetProperty(SaveRequestTimeXMLProperty, value); }
    }

    /// <summary>
    /// Save Expense XML  for Edit mode
    /// </summary>
    public string SaveExpenseXML
    {
      get { return GetProperty(SaveExpenseXMLProperty); }
      set { SetProperty(SaveExpenseXMLProperty, value); }
    }

    /// <summary>
    /// The Fixed Fees attached to this Invoice
    /// </summary>
    public InvoicedFixedFeeEntityList FixedFees
    {
      get
      {
        // Lazy load: the child list is fetched only on the first read for this instance. Later
        // reads return the same cached list, even if the stored data has changed since.
        // LoadProperty sets the value without running rules or raising change notification, so
        // OnPropertyChanged is raised by hand so that bound views see the new list.
        if (!FieldManager.FieldExists(FixedFeesProperty))
        {
          // The whole entity is passed, not just the id, so the list loader can read other header
          // fields of this invoice.
          LoadProperty(FixedFeesProperty, InvoicedFixedFeeEntityList.GetList(this));
          OnPropertyChanged(FixedFeesProperty);
        }
        // GetProperty still applies read authorization to the list that was just loaded.
        return GetProperty(FixedFeesProperty);
      }
    }

    /// <summary>
    /// The Tax Schedule attached to this Invoice
    /// </summary>
    public InvoiceTaxScheduleEntityList TaxSchedule
    {
      get
      {
        // Same lazy-load pattern as FixedFees, keyed by InvoiceID only. Each of these lists is
        // fetched independently the first time it is read.
        if (!FieldManager.FieldExists(TaxScheduleProperty))
        {
          // ReadProperty reads the id without the authorization check that GetProperty applies, so
          // the load does not fail on read permission for InvoiceID.
          LoadProperty(TaxScheduleProperty, InvoiceTaxScheduleEntityList.GetList(ReadProperty(InvoiceIDProperty)));
          OnPropertyChanged(TaxScheduleProperty);
        }
        return GetProperty(TaxScheduleProperty);
      }
    }

    /// <summary>
    /// The Tax attached to this Invoice
    /// </summary>
    public InvoiceTaxEntityList Taxes
    {
      get
      {
        if (!FieldManager.FieldExists(TaxesProperty))
        {
          LoadProperty(TaxesProperty, InvoiceTaxEntityList.GetList(ReadProperty(InvoiceIDProperty)));
          OnPropertyChanged(TaxesProperty);
        }
        return GetProperty(TaxesProperty);
      }
    }

    /// <summary>
    /// The Times attached to this Invoice
    /// </summary>
    public InvoicedTimeEntityList Times
    {
      get
      {
        if (!FieldManager.FieldExists(TimesProperty))
        {
          LoadProperty(TimesProperty, InvoicedTimeEntityList.GetList(this));
          OnPropertyChanged(TimesProperty);
        }
        return GetProperty(TimesProperty);
      }
    }

    /// <summary>
    /// The Request Times attached to this Invoice
    /// </summary>
    public InvoicedRequestTimeEntityList RequestTimes
    {
      get
      {
        if (!FieldManager.FieldExists(RequestTimesProperty))
        {
          LoadProperty(RequestTimesProperty, InvoicedRequestTimeEntityList.GetList(this));
          OnPropertyChanged(RequestTimesProperty);
        }
        return GetProperty(RequestTimesProperty);
      }
    }

    /// <summary>
    /// The Expenses attached to this Invoice
    /// </summary>
    public InvoicedExpensesEntityList Expenses
    {
      get
      {
        if (!FieldManager.FieldExists(ExpensesProperty))
        {
          LoadProperty(ExpensesProperty, InvoicedExpensesEntityList.GetList(this));
          OnPropertyChanged(ExpensesProperty);
        }
        return GetProperty(ExpensesProperty);
      }
    }

    /// <summary>
    /// The Products attached to this Invoice
    /// </summary>
    public InvoicedProductEntityList Products
    {
      get
      {
        if (!FieldManager.FieldExists(ProductsProperty))
        {
          LoadProperty(ProductsProperty, InvoicedProductEntityList.GetList(this));
          OnPropertyChanged(ProductsProperty);
        }
        return GetProperty(ProductsProperty);
      }
    }

    /// <summary>
    /// The Additional Items attached to this Invoice
    /// </summary>
    public AdditionalItemsEntityList AdditionalItems
    {
      get
      {
        if (!FieldManager.FieldExists(AdditionalItemsProperty))
        {
          LoadProperty(AdditionalItemsProperty, AdditionalItemsEntityList.GetList(this));
          OnPropertyChanged(AdditionalItemsProperty);
        }
        return GetProperty(AdditionalItemsProperty);
      }
    }

    /// <summary>
    /// The History attached to this Invoice
    /// </summary>
    public InvoiceHistoryInfoList History
    {
      get
      {
        // History and Audit are loaded through GetItems rather than GetList, but they follow the
        // same load-once rule for each instance.
        if (!FieldManager.FieldExists(HistoryProperty))
        {
          LoadProperty(HistoryProperty, InvoiceHistoryInfoList.GetItems(ReadProperty(InvoiceIDProperty)));
          OnPropertyChanged(HistoryProperty);
        }
        return GetProperty(HistoryProperty);
      }
    }

    /// <summary>
    /// The Audit attached to this Invoice
    /// </summary>
    public InvoiceAuditInfoList Audit
    {
      get
      {
        if (!FieldManager.FieldExists(AuditProperty))
        {
          LoadProperty(AuditProperty, InvoiceAuditInfoList.GetItems(ReadProperty(InvoiceIDProperty)));
          OnPropertyChanged(AuditProperty);
        }
        return GetProperty(AuditProperty);
      }
    }

    /// <summary>
    /// The Distributions attached to this Invoice
    /// </summary>
    public InvoiceDistributionEntityList Distributions
    {
      get
      {
        if (!FieldManager.FieldExists(DistributionsProperty))
        {
          LoadProperty(DistributionsProperty, InvoiceDistributionEntityList.GetList(ReadProperty(InvoiceIDProperty)));
          OnPropertyChanged(DistributionsProperty);
        }
        return GetProperty(DistributionsProperty);
      }
    }

    #endregion

    #region Validation

    protected override void AddBusinessRules()
    {
      // The base rules are registered first, and the metadata-driven rules below are added on top
      // of them.
      base.AddBusinessRules();

      // Page numbers are kept as strings, in the order added. The whole list goes to the loader in
      // a single call, so a page missing from this list contributes no rules.
      var pageNumbers = new MobileList<string>();

      #region BR_18187_v19.0.14_R1_Legacy_Invoice > Info > Customer Info > Remit To

 
      // Each region adds the page numbers whose rules apply to this entity. Duplicate entries are
      // not filtered here.
      pageNumbers.Add("99999");

      #endregion

      #region BR_18186_v19.0.14_R1_Legacy_Invoice > Info > Customer Info > Work Performed For

      pageNumbers.Add("99998");
      #endregion
      
      #region BR_17228_v19.0.14_R1_Legacy_Invoice > Customer Info > Distributions

      pageNumbers.Add("98168");
      pageNumbers.Add("98166");
      #endregion

      #region BR_13396_v19.0.14_R1_Legacy_Invoice > Create Invoice

      pageNumbers.Add("90493");

      #endregion

      #region BR_13398_v19.0.14_R1_Legacy_Invoice > Create Receipt

      pageNumbers.Add("91305");

      #endregion

      #region BR_17176_v19.0.14_R1_Legacy_Invoice > Specific > Invoice Entities > Admin > Billing Committee

      // This region adds ten consecutive pages, one entry each.
      pageNumbers.Add("71667");
      pageNumbers.Add("71668");
      pageNumbers.Add("71669");
      pageNumbers.Add("71670");
      pageNumbers.Add("71671");
      pageNumbers.Add("71672");
      pageNumbers.Add("71673");
      pageNumbers.Add("71674");
      pageNumbers.Add("71675");
      pageNumbers.Add("71676");
      #endregion

      #region BR_17167_v19.0.14_R1_Legacy_Controller > Invoices > InvoiceEntities > Individual BP > Save
      
      pageNumbers.Add("70996");
      #endregion

      #region BR_17168_v19.0.14_R1_Legacy_Controller > Invoices > InvoiceEntities > Individual BP > Delete
     
      pageNumbers.Add("70976");
      #endregion

      #region BR_16729_v19.0.14_R1_Legacy_Invoice > Create Invoice > Individual (Wizard)
     
      pageNumbers.Add("71002");
     #endregion

      // The loader takes both the page list and the type name, so renaming this class or editing
      // the list changes which rules get attached. Its PageContent and MetaData are passed to
      // AddRules together, so both must come from the same command result.
      var _businessRulesLoaderCommand = BusinessRulesLoaderCommand.Execute(pageNumbers, nameof(InvoiceEntity));
      AddRules(_businessRulesLoaderCommand.PageContent, _businessRulesLoaderCommand.MetaData);
    }
    #endregion
  }
}
