/*
 * Carries the full editable state of a contract as one flat object. It holds customer, contact and
 * contract references, billing and expense settings, approvers with delegates, GL references,
 * invoice email and format settings, revenue amounts and dates, limit values with matching warn
 * and reject flags, access lists and split billing rules. Only the constructor has code: it gives
 * the three IList properties empty lists, while the two IEnumerable properties start as null.
 * Every other property keeps its type's default until set, and no property reads or checks
 * another.
 */
namespace Albezo.WebApi.Models.Contract {
  using Albezo.WebApi.Models.KnowledgeManagement;
  using Albezo.WebApi.Models.TeamFolder;
  using System;
  using System.Collections.Generic;

  public class ContractModel : BaseModel {
    /// <summary>
    /// Starting these lists empty means a new contract has no resources and no split rules instead
    /// of null collections, so items can be added at once. The setters are public, so a caller can
    /// still replace a list, including with null.
    /// </summary>
    public ContractModel() {
      SplitBillingRule = new List<ContractSplitBillingRuleModel>();
      AllowEditToResources = new List<IdentityModel<Guid>>();
      AvailableToResources = new List<IdentityModel<Guid>>();
    }
    /// <summary>
    /// References here use IdentityModel with a Guid, Guid?, string, int? or int key depending on
    /// the property. Only the Guid? and int? ones can carry a null key.
    /// </summary>
    public IdentityModel<Guid> AdditionalContact { get; set; }

    /// <summary>
    /// Each of the eleven nullable Limit values has a Warn and a Reject flag with the same stem
    /// further down, for example ExpenseAmountLimit with WarnExpenseAmount and RejectExpenseAmount.
    /// The limits are nullable and the flags are not, so a flag can be true while its limit is
    /// null, and this model does not check the pair.
    /// </summary>
    public decimal? AdditionalItemsAmountLimit { get; set; }

    public IdentityModel<Guid?> AdditionalItemsGLA { get; set; }

    public decimal? AllItemsAmountLimit { get; set; }

    public bool AllLocations { get; set; }

    /// <summary>
    /// AllowEditToAll and AvailableToAll sit beside the AllowEditToResources and
    /// AvailableToResources lists. Both the flag and the list are kept, and setting a flag does not
    /// empty its list.
    /// </summary>
    public bool AllowEditToAll { get; set; }

    public bool AllowHDOverride { get; set; }

    public bool AllowPrjMgrBillCont { get; set; }

    public bool AllowPrjResourceRequest { get; set; }

    public bool AllowProjectOveride { get; set; }

    public bool AllowTaskResourceRequest { get; set; }

    public bool AllWorkCodes { get; set; }

    /// <summary>
    /// Approvals come in four sets of approver reference, Delegated flag and Delegate reference:
    /// time, expense, alternate time and alternate expense. DelegateInvoiceApprover and
    /// DelegateSLInvoiceApprover have no matching flag.
    /// </summary>
    public bool AltExpenseApprovalDelegated { get; set; }

    public IdentityModel<Guid> AltExpenseApprover { get; set; }

    public IdentityModel<Guid> AltTimeApprover { get; set; }

    public bool AltTimeApproverDelegated { get; set; }

    public IdentityModel<int?> ArchivingStatus { get; set; }

    public IdentityModel<Guid?> AssociatedContract { get; set; }

    /// <summary>
    /// AssociatedContractAvailable and MainContractAccess are ints, whereas MainContactAvailable,
    /// OpportunityAccess and WorkPerformedForAccess are bools. Each is set independently of the
    /// reference with the same stem.
    /// </summary>
    public int AssociatedContractAvailable { get; set; }

    public IdentityModel<Guid?> AssociatedWorkgroup { get; set; }

    public DateTime? AuditEnabledDate { get; set; }

    public bool AvailableToAll { get; set; }

    public bool Billable { get; set; }

    public IdentityModel<string> ContractCurrency { get; set; }

    public IdentityModel<Guid?> ContractManager { get; set; }

    public IdentityModel<Guid?> BillingOffice { get; set; }

    /// <summary>
    /// BillingRateToUse is an int, while CostRateToUse and CurrencyToUse are bools. The rate choice
    /// can therefore take more than two values, but the other two cannot.
    /// </summary>
    public int BillingRateToUse { get; set; }

    public IdentityModel<string> BillingType { get; set; }

    public IdentityModel<Guid?> BillToWorkLocation { get; set; }

    public IdentityModel<Guid?> BillToWorkLocationGroup { get; set; }

    /// <summary>
    /// The Budget flags are nullable bools, so unset is distinct from false. BudgetCreator and
    /// BudgetId are raw nullable Guids rather than IdentityModel references.
    /// </summary>
    public bool? BudgetAllowEditToAll { get; set; }

    public bool? BudgetAvailableToAll { get; set; }

    public Guid? BudgetCreator { get; set; }

    public Guid? BudgetId { get; set; }

    public string ClientMainPhone { get; set; }

    public IdentityModel<Guid> Contract { get; set; }

    public decimal? ContractAmount { get; set; }

    public DateTime? ContractEndDate { get; set; }

    public string ContractNumber { get; set; }

    public IdentityModel<Guid?> ContractType { get; set; }

    public IdentityModel<Guid> CostCenter { get; set; }

    public bool CostCenterType { get; set; }

    public bool CostRateToUse { get; set; }

    public IdentityModel<Guid> CreatedBy { get; set; }

    public string CreatedFrom { get; set; }

    public DateTime CreatedOn { get; set; }

    public IdentityModel<Guid> CrGLTime { get; set; }

    public bool CurrencyToUse { get; set; }

    public bool CustAccess { get; set; }

    public IdentityModel<Guid> Customer { get; set; }

    public IdentityModel<Guid?> DefaultBillingRole { get; set; }

    public IdentityModel<Guid> DelegateAltExpenseApprover { get; set; }

    public IdentityModel<Guid> DelegateAltTimeApprover { get; set; }

    public IdentityModel<Guid> DelegateExpenseApprover { get; set; }

    public IdentityModel<Guid> DelegateInvoiceApprover { get; set; }

    public IdentityModel<Guid> DelegateSLInvoiceApprover { get; set; }

    public IdentityModel<Guid> DelegateTimeApprover { get; set; }

    public string Description { get; set; }

    public IdentityModel<Guid> DrGLTime { get; set; }

    public DateTime? EffectiveDate { get; set; }

    public bool EnableAutoUpdateCost { get; set; }

    public bool EnableAutoUpdateRate { get; set; }

    public bool EnableBatchInvoice { get; set; }

    public bool EnableProjectTimeApproval { get; set; }

    public decimal? ExpenseAmountLimit { get; set; }

    public bool ExpenseApprovalDelegated { get; set; }

    public IdentityModel<Guid> ExpenseApprover { get; set; }

    public decimal? ExpenseBillingPercentage { get; set; }

    public IdentityModel<string> ExpenseBillingType { get; set; }

    public IdentityModel<string> ExpenseGLA { get; set; }

    public decimal? ExpenseMinimum { get; set; }

    public decimal? ExpenseQuantityLimit { get; set; }

    /// <summary>
    /// ExpStartDate, FFStartDate and ResStartDate are nullable and independent of EffectiveDate and
    /// ContractEndDate. The model does not require any order among them.
    /// </summary>
    public DateTime? ExpStartDate { get; set; }

    public bool FedAudit { get; set; }

    public DateTime? FFStartDate { get; set; }

    public decimal? FixedFeeAmountLimit { get; set; }

    public bool ForceFixedFeeSelection { get; set; }

    public bool GroupByProjectResourceAndRate { get; set; }

    public IdentityModel<Guid?> HelpDesk { get; set; }

    public IdentityModel<Guid> InternalContact { get; set; }

    public string InvoiceComments { get; set; }

    /// <summary>
    /// The invoice email fields are plain strings with no format check in this model, so they keep
    /// exactly what is assigned.
    /// </summary>
    public string InvoiceEmailCc { get; set; }

    public string InvoiceEmailComment { get; set; }

    public string InvoiceEmailSubject { get; set; }

    public string InvoiceEmailTo { get; set; }

    public IdentityModel<Guid?> InvoiceFormat { get; set; }

    public bool InvoiceMaximum { get; set; }

    /// <summary>
    /// KnowledgeManagement and TeamFolders are not set by the constructor, so they are null on a
    /// new instance. Code that enumerates them must allow for that.
    /// </summary>
    public IEnumerable<KnowledgeItemModel> KnowledgeManagement { get; set; }

    public IdentityModel<string> LanguagePreference { get; set; }

    public IdentityModel<Guid?> LineOfBusiness { get; set; }

    public decimal? Lm { get; set; }

    public bool LockDeSubmitTime { get; set; }

    public bool LockTEXfer { get; set; }

    public IdentityModel<Guid?> MainContact { get; set; }

    public bool MainContactAvailable { get; set; }

    public string MainContactPrefix { get; set; }

    public string MainContactPrimaryPhone { get; set; }

    public string MainContactSuffix { get; set; }

    public IdentityModel<Guid> MainContract { get; set; }

    public int MainContractAccess { get; set; }

    /// <summary>
    /// MaximumAmount is nullable, so an absent maximum stays distinct from zero. The InvoiceMaximum
    /// flag is a separate bool, and neither property reads the other.
    /// </summary>
    public decimal? MaximumAmount { get; set; }

    public IdentityModel<Guid> Opportunity { get; set; }

    public bool OpportunityAccess { get; set; }

    public string OtherBillingInformation { get; set; }

    public bool OverrideTaskRestriction { get; set; }

    public bool Overtime { get; set; }

    public decimal? OvertimePercentage { get; set; }

    public IdentityModel<Guid?> PaymentTerms { get; set; }

    public bool PreventTaxChanges { get; set; }

    public decimal? ProductAmountLimit { get; set; }

    public decimal? ProductQuantityLimit { get; set; }

    public bool RecognizeRevenue { get; set; }

    public bool RejectAdditionalItemsAmount { get; set; }

    public bool RejectAllItemsAmount { get; set; }

    public bool RejectExpenseAmount { get; set; }

    public bool RejectExpenseQuantity { get; set; }

    public bool RejectFixedFeeAmount { get; set; }

    public bool RejectProductAmount { get; set; }

    public bool RejectProductQuantity { get; set; }

    public bool RejectRequestTimeAmount { get; set; }

    public bool RejectRequestTimeEffort { get; set; }

    public bool RejectTimeAmount { get; set; }

    public bool RejectTimeEffort { get; set; }

    public IdentityModel<Guid> RemitToAddress { get; set; }

    public IdentityModel<Guid?> Request { get; set; }

    public IdentityModel<Guid?> RequestProductGLA { get; set; }

    public decimal? RequestTimeAmountLimit { get; set; }

    public bool RequestTimeCapital { get; set; }

    public decimal? RequestTimeEffortLimit { get; set; }

    public IdentityModel<Guid?> RequestTimeGLA { get; set; }

    public DateTime? ResStartDate { get; set; }

    /// <summary>
    /// Each revenue amount from here down is a nullable decimal. RevPrev, RevRec, RevTent and Rraf
    /// are each followed by a nullable date, while RevAdjTotal here and TotRev further down have no
    /// date beside them.
    /// </summary>
    public decimal? RevAdjTotal { get; set; }

    public decimal? RevPrev { get; set; }

    public DateTime? RevPrevDate { get; set; }

    public decimal? RevRec { get; set; }

    public DateTime? RevRecDate { get; set; }

    public decimal? RevTent { get; set; }

    public DateTime? RevTentDate { get; set; }

    public decimal? Rraf { get; set; }

    public DateTime? RRAfterDate { get; set; }

    /// <summary>
    /// The RR flags are independent bools. Nothing in this model sets one from another or from the
    /// revenue amounts above.
    /// </summary>
    public bool RRChg { get; set; }

    public bool RRDel { get; set; }

    public bool RRExpChg { get; set; }

    public bool RROn { get; set; }

    public bool RRTimeChg { get; set; }

    public IdentityModel<Guid?> SecondLevelApprover { get; set; }

    public bool ShowMainContact { get; set; }

    public bool ShowNetTax { get; set; }

    /// <summary>
    /// SplitBilling, SplitBillingChanged, SplitChangeDate and SplitPercent are stored apart from
    /// the SplitBillingRule list. The model neither checks SplitPercent against the rules nor
    /// requires rules when SplitBilling is true.
    /// </summary>
    public bool SplitBilling { get; set; }

    public bool SplitBillingChanged { get; set; }

    public DateTime? SplitChangeDate { get; set; }

    public decimal? SplitPercent { get; set; }

    public IdentityModel<string> Status { get; set; }

    public bool TaxOnRecordDate { get; set; }

    public bool TaxOnSum { get; set; }

    public IEnumerable<TeamFolderModel> TeamFolders { get; set; }

    public bool Template { get; set; }

    public decimal? TimeAmountLimit { get; set; }

    public bool TimeApprovalDelegated { get; set; }

    public IdentityModel<Guid> TimeApprover { get; set; }

    public decimal? TimeEffortLimit { get; set; }

    public IdentityModel<Guid?> TimeGLA { get; set; }

    public decimal? TotRev { get; set; }

    public IdentityModel<Guid?> UpdatedBy { get; set; }

    public DateTime? UpdatedOn { get; set; }

    /// <summary>
    /// UseAddress is a nullable int rather than a bool, so it can hold more than two choices or be
    /// unset.
    /// </summary>
    public int? UseAddress { get; set; }

    public bool UseBODailyConversion { get; set; }

    public string UserDefinedContractId { get; set; }

    public bool UseTwoLevelApproval { get; set; }

    public bool UseTwoLevelOnContractOverage { get; set; }

    public bool UseTwoLevelOnWOffs { get; set; }

    public bool WarnAdditionalItemsAmount { get; set; }

    public bool WarnAllItemsAmount { get; set; }

    public bool WarnExpenseAmount { get; set; }

    public bool WarnExpenseQuantity { get; set; }

    public bool WarnFixedFeeAmount { get; set; }

    public bool WarnProductAmount { get; set; }

    public bool WarnProductQuantity { get; set; }

    public bool WarnRequestTimeAmount { get; set; }

    public bool WarnRequestTimeEffort { get; set; }

    public bool WarnTimeAmount { get; set; }

    public bool WarnTimeEffort { get; set; }

    public IdentityModel<Guid?> WorkCode { get; set; }

    public IdentityModel<Guid?> WorkCodeCategory { get; set; }

    public IdentityModel<Guid> WorkPerformedFor { get; set; }

    public bool WorkPerformedForAccess { get; set; }

    public IList<IdentityModel<Guid>> AvailableToResources { get; set; }
    public IList<IdentityModel<Guid>> AllowEditToResources { get; set; }

    public IList<ContractSplitBillingRuleModel> SplitBillingRule { get; set; }
  }
}
