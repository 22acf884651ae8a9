/*
 * Registers CSLA property metadata for the engagement business object. Each static field pairs one
 * property of EngagementEntity with the PropertyInfo that RegisterProperty builds from the lambda;
 * the lambda is read as an expression tree to get the property's name and is never run. The
 * class's accessors and rules use these fields as keys to store and fetch values in CSLA's field
 * manager. Registration happens once per type, as part of static field initialization, in
 * declaration order. Registered types range from Guid, bool, decimal? and string values through
 * SmartDate and IdentityField wrappers to list and entity types.
 */
using System;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Csla;

namespace Albezo.BusinessServices.Engagement
{
    public partial class EngagementEntity : CPBusinessBase<EngagementEntity>, IChangeTracking, IPropertyTracking, IMetadata
    {

        /// <summary>
        /// CSLA keys this metadata by the property named in the lambda, EngagementId here. The
        /// static field's own name and casing only matter to code inside this class that refers to
        /// it. Because the lambda refers to the member directly, renaming the property without
        /// updating this line fails to compile instead of leaving a stale name registered.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> engagementIdProperty = RegisterProperty<System.Guid>(p => p.EngagementId);

        /// <summary>
        /// Unlike most identifiers below, ParentEngagementId is a bare Guid with no wrapper and no
        /// nullability. No default value is passed, so until it is set it holds default(Guid),
        /// which is Guid.Empty, rather than null.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> ParentEngagementIdProperty = RegisterProperty<System.Guid>(c => c.ParentEngagementId);

        /// <summary>
        /// SmartDate is CSLA's date struct that can represent an empty date as distinct from a real
        /// one. That lets an unset creation or update stamp be told apart without making the type
        /// nullable.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> createdOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);

        /// <summary>
        /// CreatedBy wraps a non-nullable Guid, while UpdatedBy a few lines below wraps Guid?, so
        /// of this pair only the updater's identifier can be null.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid>> createdByProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.CreatedBy);

        public static readonly PropertyInfo<SmartDate> updatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);

        public static readonly PropertyInfo<IdentityField<System.Guid?>> updatedByProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.UpdatedBy);

        /// <summary>
        /// The type argument to RegisterProperty sets the value type that reads and writes through
        /// this PropertyInfo are typed with. It has to match the property's declared type, here
        /// IdentityField&lt;Guid&gt;.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid>> customerIdProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.CustomerId);   

        /// <summary>
        /// Plain string registrations like Name and Description carry no wrapper, unlike the
        /// identifier-style fields around them that use IdentityField.
        /// </summary>
        public static readonly PropertyInfo<string> nameProperty = RegisterProperty<string>(p => p.Name);

        public static readonly PropertyInfo<string> descriptionProperty = RegisterProperty<string>(p => p.Description);

        public static readonly PropertyInfo<IdentityField<System.Guid?>> billingManagerIdProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.BillingManagerId);

        /// <summary>
        /// IdentityField is used here with a string type argument instead of a Guid. The same
        /// string form recurs for BillingCurrency, BillingType, ExpenseBillingType,
        /// LanguagePreference and ExpenseGLA.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<string>> engagementStatusProperty = RegisterProperty<IdentityField<string>>(p => p.EngagementStatus);

        public static readonly PropertyInfo<IdentityField<System.Guid?>> lineOfBusinessProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.LineOfBusiness);

        public static readonly PropertyInfo<string> contractNumberProperty = RegisterProperty<string>(p => p.ContractNumber);

        public static readonly PropertyInfo<IdentityField<System.Guid?>> contractTypeProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.ContractType);

        /// <summary>
        /// System.Nullable&lt;decimal&gt; is the same type as the decimal? spelling used further
        /// down; both spellings register an identical property type. Nullable amounts let "no
        /// value" stay distinct from a zero amount.
        /// </summary>
        public static readonly PropertyInfo<System.Nullable<decimal>> contractAmountProperty = RegisterProperty<System.Nullable<decimal>>(p => p.ContractAmount);

        public static readonly PropertyInfo<SmartDate> effectiveDateProperty = RegisterProperty<SmartDate>(p => p.EffectiveDate);

        public static readonly PropertyInfo<IdentityField<System.Guid?>> billingOfficeIdProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.BillingOfficeId);

        public static readonly PropertyInfo<IdentityField<string>> billingCurrencyProperty = RegisterProperty<IdentityField<string>>(p => p.BillingCurrency);

        public static readonly PropertyInfo<IdentityField<System.Guid?>> paymentTermsProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.PaymentTerms);

        public static readonly PropertyInfo<string> otherBillingInformationProperty = RegisterProperty<string>(p => p.OtherBillingInformation);

        public static readonly PropertyInfo<IdentityField<string>> billingTypeProperty = RegisterProperty<IdentityField<string>>(p => p.BillingType);

        public static readonly PropertyInfo<IdentityField<string>> expenseBillingTypeProperty = RegisterProperty<IdentityField<string>>(p => p.ExpenseBillingType);

        /// <summary>
        /// ExpenseBillingPercentage, like OvertimePercentage below, is a nullable decimal. Nothing
        /// in this registration limits its range, so any bounds must come from rules or setters.
        /// </summary>
        public static readonly PropertyInfo<System.Nullable<decimal>> expenseBillingPercentageProperty = RegisterProperty<System.Nullable<decimal>>(p => p.ExpenseBillingPercentage);

        /// <summary>
        /// Boolean registrations with no default argument start as false until they are loaded or
        /// set.
        /// </summary>
        public static readonly PropertyInfo<bool> invoiceMaximumProperty = RegisterProperty<bool>(p => p.InvoiceMaximum);

        public static readonly PropertyInfo<bool> TaxOnSumProperty = RegisterProperty<bool>(p => p.TaxOnSum);

        public static readonly PropertyInfo<System.Nullable<decimal>> maximumAmountProperty = RegisterProperty<System.Nullable<decimal>>(p => p.MaximumAmount);

        public static readonly PropertyInfo<bool> preventTaxChangesProperty = RegisterProperty<bool>(p => p.PreventTaxChanges);

        public static readonly PropertyInfo<IdentityField<System.Guid?>> mainContactProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.MainContact);

        public static readonly PropertyInfo<bool> billableProperty = RegisterProperty<bool>(p => p.Billable);

        /// <summary>
        /// Expense approval is spread over several registrations: ExpenseApproverId,
        /// AltExpenseApprover, ExpenseApprovalDelegated, and further down
        /// AltExpenseApprovalDelegated, DelegateExpenseApproverId and DelegateAltExpenseApproverId.
        /// All the approver identifiers among them wrap a non-nullable Guid.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid>> expenseApproverIdProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.ExpenseApproverId);

        public static readonly PropertyInfo<IdentityField<System.Guid>> altExpenseApproverProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.AltExpenseApprover);

        public static readonly PropertyInfo<bool> expenseApprovalDelegatedProperty = RegisterProperty<bool>(p => p.ExpenseApprovalDelegated);

        public static readonly PropertyInfo<System.Nullable<decimal>> expenseMinimumProperty = RegisterProperty<System.Nullable<decimal>>(p => p.ExpenseMinimum);

        public static readonly PropertyInfo<bool> useTwoLevelApprovalProperty = RegisterProperty<bool>(p => p.UseTwoLevelApproval);

        /// <summary>
        /// SecondLevelApprover wraps Guid?, unlike the primary and alternate approver fields, so it
        /// alone of the approver identifiers can hold null.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid?>> secondLevelApproverProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.SecondLevelApprover);

        public static readonly PropertyInfo<bool> useTwoLevelOnContractOverageProperty = RegisterProperty<bool>(p => p.UseTwoLevelOnContractOverage);

        public static readonly PropertyInfo<bool> useTwoLevelOnWOffsProperty = RegisterProperty<bool>(p => p.UseTwoLevelOnWOffs);

        /// <summary>
        /// Time approval follows the same layout as expense approval. TimeApproverID,
        /// AltTimeApproverID and the DelegateTimeApproverId / DelegateAltTimeApproverId pair are
        /// non-nullable, each with its own delegated flag.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid>> timeApproverIDProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.TimeApproverID);

        public static readonly PropertyInfo<IdentityField<System.Guid?>> defaultBillingRoleProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.DefaultBillingRole);

        public static readonly PropertyInfo<bool> overtimeProperty = RegisterProperty<bool>(p => p.Overtime);

        public static readonly PropertyInfo<System.Nullable<decimal>> overtimePercentageProperty = RegisterProperty<System.Nullable<decimal>>(p => p.OvertimePercentage);

        public static readonly PropertyInfo<bool> allowProjectOverideProperty = RegisterProperty<bool>(p => p.AllowProjectOveride);

        public static readonly PropertyInfo<IdentityField<System.Guid>> altTimeApproverIDProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.AltTimeApproverID);

        public static readonly PropertyInfo<bool> timeApprovalDelegatedProperty = RegisterProperty<bool>(p => p.TimeApprovalDelegated);

        /// <summary>
        /// AltTimeApproverDelegated and TimeApprovalDelegated are separate registrations, so each
        /// delegation flag has its own field slot and its own dirty state.
        /// </summary>
        public static readonly PropertyInfo<bool> altTimeApproverDelegatedProperty = RegisterProperty<bool>(p => p.AltTimeApproverDelegated);

        public static readonly PropertyInfo<IdentityField<System.Guid>> delegateAltTimeApproverIdProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.DelegateAltTimeApproverId);

        public static readonly PropertyInfo<IdentityField<System.Guid>> delegateTimeApproverIdProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.DelegateTimeApproverId);

        public static readonly PropertyInfo<bool> altExpenseApprovalDelegatedProperty = RegisterProperty<bool>(p => p.AltExpenseApprovalDelegated);

        public static readonly PropertyInfo<IdentityField<System.Guid>> delegateExpenseApproverIdProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.DelegateExpenseApproverId);

        public static readonly PropertyInfo<IdentityField<System.Guid>> delegateAltExpenseApproverIdProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.DelegateAltExpenseApproverId);

        /// <summary>
        /// ContractEndDate is a SmartDate, like EffectiveDate above. No ordering between the two
        /// dates is enforced by registering them.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> contractEndDateProperty = RegisterProperty<SmartDate>(p => p.ContractEndDate);

        public static readonly PropertyInfo<bool> availableToAllProperty = RegisterProperty<bool>(p => p.AvailableToAll);

        public static readonly PropertyInfo<IdentityField<System.Guid>> opportunityIdProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.OpportunityId);

        public static readonly PropertyInfo<bool> forceFixedFeeSelectionProperty = RegisterProperty<bool>(p => p.ForceFixedFeeSelection);

        public static readonly PropertyInfo<bool> deletedProperty = RegisterProperty<bool>(p => p.Deleted);

        public static readonly PropertyInfo<bool> showNetTaxProperty = RegisterProperty<bool>(p => p.ShowNetTax);

        /// <summary>
        /// NetTax is registered as a raw Nullable&lt;Guid&gt; instead of an IdentityField, so it
        /// holds a bare identifier or null, unlike the wrapped references around it.
        /// </summary>
        public static readonly PropertyInfo<System.Nullable<System.Guid>> netTaxProperty = RegisterProperty<System.Nullable<System.Guid>>(p => p.NetTax);

        /// <summary>
        /// RRDel, RRChg, RRExpChg and RROn are independent booleans, each defaulting to false.
        /// RRTimeChg, registered further down, belongs with them by name but has its own slot.
        /// </summary>
        public static readonly PropertyInfo<bool> rRDelProperty = RegisterProperty<bool>(p => p.RRDel);

        public static readonly PropertyInfo<bool> rRChgProperty = RegisterProperty<bool>(p => p.RRChg);

        public static readonly PropertyInfo<bool> rRExpChgProperty = RegisterProperty<bool>(p => p.RRExpChg);

        public static readonly PropertyInfo<bool> rROnProperty = RegisterProperty<bool>(p => p.RROn);


        public static readonly PropertyInfo<SmartDate> rRAfterDateProperty = RegisterProperty<SmartDate>(p => p.RRAfterDate);

        /// <summary>
        /// The nullable decimal and SmartDate registrations from here on come in value/date pairs:
        /// RevPrev with RevPrevDate and RevRec with RevRecDate. RevTent's date, RevTentDate, is
        /// registered much later. Registration order does not need to keep related fields together.
        /// </summary>
        public static readonly PropertyInfo<System.Nullable<decimal>> totRevProperty = RegisterProperty<System.Nullable<decimal>>(p => p.TotRev);

        public static readonly PropertyInfo<System.Nullable<decimal>> lmProperty = RegisterProperty<System.Nullable<decimal>>(p => p.Lm);

        public static readonly PropertyInfo<System.Nullable<decimal>> rrafProperty = RegisterProperty<System.Nullable<decimal>>(p => p.Rraf);

        public static readonly PropertyInfo<System.Nullable<decimal>> ppcProperty = RegisterProperty<System.Nullable<decimal>>(p => p.Ppc);

        public static readonly PropertyInfo<System.Nullable<decimal>> revPrevProperty = RegisterProperty<System.Nullable<decimal>>(p => p.RevPrev);

        public static readonly PropertyInfo<SmartDate> revPrevDateProperty = RegisterProperty<SmartDate>(p => p.RevPrevDate);

        public static readonly PropertyInfo<System.Nullable<decimal>> revTentProperty = RegisterProperty<System.Nullable<decimal>>(p => p.RevTent);

        public static readonly PropertyInfo<System.Nullable<decimal>> revRecProperty = RegisterProperty<System.Nullable<decimal>>(p => p.RevRec);

        public static readonly PropertyInfo<SmartDate> revRecDateProperty = RegisterProperty<SmartDate>(p => p.RevRecDate);

        public static readonly PropertyInfo<System.Nullable<decimal>> revAdjTotalProperty = RegisterProperty<System.Nullable<decimal>>(p => p.RevAdjTotal);

        /// <summary>
        /// Invoiceformatid is registered with the name exactly as the property spells it. Any
        /// lookup by property name string has to use that same casing.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid?>> invoiceformatidProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.Invoiceformatid);

        public static readonly PropertyInfo<IdentityField<string>> languagePreferenceProperty = RegisterProperty<IdentityField<string>>(p => p.LanguagePreference);

        /// <summary>
        /// UseAddress is a nullable int rather than a bool or identifier, so it can carry more than
        /// two values plus null.
        /// </summary>
        public static readonly PropertyInfo<System.Nullable<int>> useAddressProperty = RegisterProperty<System.Nullable<int>>(p => p.UseAddress);

        public static readonly PropertyInfo<bool> costCenterTypeProperty = RegisterProperty<bool>(p => p.CostCenterType);

        /// <summary>
        /// ExpenseGLA wraps a string, while ExpenseGLAId further down wraps Guid?. They are two
        /// separate registrations with different names and types, each with its own storage.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<string>> expenseGLAProperty = RegisterProperty<IdentityField<string>>(p => p.ExpenseGLA);

        /// <summary>
        /// DrGLTime and CrGLTime both wrap non-nullable Guids and are registered as a pair of
        /// independent fields.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid>> drGLTimeProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.DrGLTime);

        public static readonly PropertyInfo<IdentityField<System.Guid>> crGLTimeProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.CrGLTime);

        public static readonly PropertyInfo<bool> rRTimeChgProperty = RegisterProperty<bool>(p => p.RRTimeChg);

        public static readonly PropertyInfo<bool> enableBatchInvoiceProperty = RegisterProperty<bool>(p => p.EnableBatchInvoice);

        public static readonly PropertyInfo<bool> enableProjectTimeApprovalProperty = RegisterProperty<bool>(p => p.EnableProjectTimeApproval);

        public static readonly PropertyInfo<bool> allowEditToAllProperty = RegisterProperty<bool>(p => p.AllowEditToAll);

        public static readonly PropertyInfo<IdentityField<System.Guid?>> associatedWorkgroupProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.AssociatedWorkgroup);

        public static readonly PropertyInfo<bool> allowHDOverrideProperty = RegisterProperty<bool>(p => p.AllowHDOverride);

        /// <summary>
        /// AlternateName and FullName are plain strings beside Name. Registration alone does not
        /// tie their values to each other.
        /// </summary>
        public static readonly PropertyInfo<string> alternateNameProperty = RegisterProperty<string>(p => p.AlternateName);

        public static readonly PropertyInfo<string> fullNameProperty = RegisterProperty<string>(p => p.FullName);

        public static readonly PropertyInfo<IdentityField<System.Guid?>> helpDeskIdProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.HelpDeskId);

        public static readonly PropertyInfo<bool> overrideTaskRestrictionProperty = RegisterProperty<bool>(p => p.OverrideTaskRestriction);

        public static readonly PropertyInfo<bool> allowPrjMgrBillContProperty = RegisterProperty<bool>(p => p.AllowPrjMgrBillCont);

        public static readonly PropertyInfo<bool> templateProperty = RegisterProperty<bool>(p => p.Template);

        public static readonly PropertyInfo<IdentityField<System.Guid?>> associatedEngagementProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.AssociatedEngagement);

        /// <summary>
        /// Lcid is registered as a short, a 16-bit value, instead of the int used for other numeric
        /// codes in this class.
        /// </summary>
        public static readonly PropertyInfo<short> lcidProperty = RegisterProperty<short>(p => p.Lcid);

        /// <summary>
        /// The invoice approver delegates, DelegateInvoiceApproverID and
        /// DelegateSLInvoiceApproverID, wrap non-nullable Guids like the time and expense delegate
        /// identifiers.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid>> delegateInvoiceApproverIDProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.DelegateInvoiceApproverID);

        public static readonly PropertyInfo<IdentityField<System.Guid>> delegateSLInvoiceApproverIDProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.DelegateSLInvoiceApproverID);

        public static readonly PropertyInfo<IdentityField<System.Guid>> workPerformedForProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.WorkPerformedFor);

        public static readonly PropertyInfo<IdentityField<System.Guid>> additionalContactIdProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.AdditionalContactId);

        public static readonly PropertyInfo<IdentityField<System.Guid>> internalContactIdProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.InternalContactId);  

        public static readonly PropertyInfo<string> userDefinedEngagementIdProperty = RegisterProperty<string>(p => p.UserDefinedEngagementId);

        public static readonly PropertyInfo<bool> allLocationsProperty = RegisterProperty<bool>(p => p.AllLocations);

        public static readonly PropertyInfo<bool> allWorkCodesProperty = RegisterProperty<bool>(p => p.AllWorkCodes);

        /// <summary>
        /// FedAudit is a flag and AuditEnabledDate its SmartDate companion; an empty SmartDate can
        /// represent "no date recorded".
        /// </summary>
        public static readonly PropertyInfo<bool> fedAuditProperty = RegisterProperty<bool>(p => p.FedAudit);

        public static readonly PropertyInfo<SmartDate> auditEnabledDateProperty = RegisterProperty<SmartDate>(p => p.AuditEnabledDate);

        public static readonly PropertyInfo<string> invoiceCommentsProperty = RegisterProperty<string>(p => p.InvoiceComments);

        /// <summary>
        /// SplitBilling, MainEngagementId and SplitChangeDate are registered next to each other.
        /// SplitPercent and SplitBillingRule come much later.
        /// </summary>
        public static readonly PropertyInfo<bool> splitBillingProperty = RegisterProperty<bool>(p => p.SplitBilling);

        public static readonly PropertyInfo<IdentityField<System.Guid>> mainEngagementIdProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.MainEngagementId);

        public static readonly PropertyInfo<SmartDate> splitChangeDateProperty = RegisterProperty<SmartDate>(p => p.SplitChangeDate);

        /// <summary>
        /// UserMetaTags and SystemMetaTags are two separate string fields, so user-set and
        /// system-set tags are stored and tracked independently.
        /// </summary>
        public static readonly PropertyInfo<string> userMetaTagsProperty = RegisterProperty<string>(p => p.UserMetaTags);

        public static readonly PropertyInfo<string> systemMetaTagsProperty = RegisterProperty<string>(p => p.SystemMetaTags);

        public static readonly PropertyInfo<bool> requestTimeCapitalProperty = RegisterProperty<bool>(p => p.RequestTimeCapital);

        public static readonly PropertyInfo<bool> enableAutoUpdateRateProperty = RegisterProperty<bool>(p => p.EnableAutoUpdateRate);

        public static readonly PropertyInfo<bool> allowPrjResourceRequestProperty = RegisterProperty<bool>(p => p.AllowPrjResourceRequest);

        public static readonly PropertyInfo<bool> allowTaskResourceRequestProperty = RegisterProperty<bool>(p => p.AllowTaskResourceRequest);

        public static readonly PropertyInfo<IdentityField<System.Guid>> costCenterIdProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.CostCenterId);

        public static readonly PropertyInfo<bool> lockTEXferProperty = RegisterProperty<bool>(p => p.LockTEXfer);

        public static readonly PropertyInfo<bool> lockDeSubmitTimeProperty = RegisterProperty<bool>(p => p.LockDeSubmitTime);

        public static readonly PropertyInfo<SmartDate> revTentDateProperty = RegisterProperty<SmartDate>(p => p.RevTentDate);

        public static readonly PropertyInfo<bool> enableAutoUpdateCostProperty = RegisterProperty<bool>(p => p.EnableAutoUpdateCost);

        /// <summary>
        /// RemitToAddress wraps a non-nullable Guid, whereas the BillToWorkLocation identifiers
        /// below wrap Guid? and can be null.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid>> remitToAddressProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.RemitToAddress);

        public static readonly PropertyInfo<bool> taxOnRecordDateProperty = RegisterProperty<bool>(p => p.TaxOnRecordDate);

        public static readonly PropertyInfo<bool> showMainContactProperty = RegisterProperty<bool>(p => p.ShowMainContact);

        public static readonly PropertyInfo<IdentityField<System.Guid?>> requestIdProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.RequestId);

        public static readonly PropertyInfo<bool> removeAllowExpenseOverideProperty = RegisterProperty<bool>(p => p.RemoveAllowExpenseOveride);

        public static readonly PropertyInfo<IdentityField<System.Guid?>> billToWorkLocationGroupIdProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.BillToWorkLocationGroupId);

        public static readonly PropertyInfo<IdentityField<System.Guid?>> billToWorkLocationIdProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.BillToWorkLocationId);

        public static readonly PropertyInfo<IdentityField<System.Guid?>> workCodeCategoryIdProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.WorkCodeCategoryId);

        public static readonly PropertyInfo<IdentityField<System.Guid?>> workCodeIdProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.WorkCodeId);

        /// <summary>
        /// UpdateBOs and the RemoveAll*, UncheckAllowOverride, BillableChanged and
        /// SplitBillingChanged flags are registered the same way as data fields. If they are set
        /// through CSLA's SetProperty, changing them marks the object dirty like any other field.
        /// </summary>
        public static readonly PropertyInfo<bool> updateBOsProperty = RegisterProperty<bool>(p => p.UpdateBOs);

        public static readonly PropertyInfo<bool> removeAllServicesRatesProperty = RegisterProperty<bool>(p => p.RemoveAllServicesRates);

        public static readonly PropertyInfo<bool> removeAllFixedFeeProperty = RegisterProperty<bool>(p => p.RemoveAllFixedFee);

        public static readonly PropertyInfo<bool> removeAllProductProperty = RegisterProperty<bool>(p => p.RemoveAllProduct);

        public static readonly PropertyInfo<bool> uncheckAllowOverrideProperty = RegisterProperty<bool>(p => p.UncheckAllowOverride);

        public static readonly PropertyInfo<bool> billableChangedProperty = RegisterProperty<bool>(p => p.BillableChanged);

        public static readonly PropertyInfo<bool> splitBillingChangedProperty = RegisterProperty<bool>(p => p.SplitBillingChanged);

        public static readonly PropertyInfo<string> createdFromProperty = RegisterProperty<string>(p => p.CreatedFrom);

        /// <summary>
        /// CurrencyToUse is a bool while BillingRateToUse is an int. The two selectors hold
        /// different ranges: two states versus any integer.
        /// </summary>
        public static readonly PropertyInfo<bool> currencyToUseProperty = RegisterProperty<bool>(p => p.CurrencyToUse);

        public static readonly PropertyInfo<int> billingRateToUseProperty = RegisterProperty<int>(p => p.BillingRateToUse);

        /// <summary>
        /// The lambda parameter name (c here, p elsewhere) has no effect. Only the member it
        /// accesses is read from the expression.
        /// </summary>
        public static readonly PropertyInfo<string> UpdatesProperty = RegisterProperty<string>(c => c.Updates);

        public static readonly PropertyInfo<bool> UseBODailyConversionProperty = RegisterProperty<bool>(p => p.UseBODailyConversion);

        public static readonly PropertyInfo<bool> GroupByProjectResourceAndRateProperty = RegisterProperty<bool>(p => p.GroupByProjectResourceAndRate);

        /// <summary>
        /// The limit settings from here on repeat one layout for each category: a decimal? limit
        /// followed by a Reject and a Warn boolean. For example, the time amount set is
        /// TimeAmountLimit, RejectTimeAmount and WarnTimeAmount. A null limit is distinct from a
        /// zero limit, and the two flags are independent fields that can both be true.
        /// </summary>
        public static readonly PropertyInfo<decimal?> allItemsAmountLimitProperty = RegisterProperty<decimal?>(p => p.AllItemsAmountLimit);

        public static readonly PropertyInfo<bool> rejectAllItemsAmountProperty = RegisterProperty<bool>(p => p.RejectAllItemsAmount);

        public static readonly PropertyInfo<bool> warnAllItemsAmountProperty = RegisterProperty<bool>(p => p.WarnAllItemsAmount);

        public static readonly PropertyInfo<decimal?> timeAmountLimitProperty = RegisterProperty<decimal?>(p => p.TimeAmountLimit);

        public static readonly PropertyInfo<bool> rejectTimeAmountProperty = RegisterProperty<bool>(p => p.RejectTimeAmount);

        public static readonly PropertyInfo<bool> warnTimeAmountProperty = RegisterProperty<bool>(p => p.WarnTimeAmount);

        public static readonly PropertyInfo<decimal?> timeEffortLimitProperty = RegisterProperty<decimal?>(p => p.TimeEffortLimit);

        public static readonly PropertyInfo<bool> rejectTimeEffortProperty = RegisterProperty<bool>(p => p.RejectTimeEffort);

        public static readonly PropertyInfo<bool> warnTimeEffortProperty = RegisterProperty<bool>(p => p.WarnTimeEffort);

        public static readonly PropertyInfo<decimal?> requestTimeAmountLimitProperty = RegisterProperty<decimal?>(p => p.RequestTimeAmountLimit);

        public static readonly PropertyInfo<bool> rejectRequestTimeAmountProperty = RegisterProperty<bool>(p => p.RejectRequestTimeAmount);

        public static readonly PropertyInfo<bool> warnRequestTimeAmountProperty = RegisterProperty<bool>(p => p.WarnRequestTimeAmount);

        public static readonly PropertyInfo<decimal?> requestTimeEffortLimitProperty = RegisterProperty<decimal?>(p => p.RequestTimeEffortLimit);

        public static readonly PropertyInfo<bool> rejectRequestTimeEffortProperty = RegisterProperty<bool>(p => p.RejectRequestTimeEffort);

        public static readonly PropertyInfo<bool> warnRequestTimeEffortProperty = RegisterProperty<bool>(p => p.WarnRequestTimeEffort);

        /// <summary>
        /// The product category carries two limit triplets, one for amount and one for quantity, as
        /// expense does further down. Amount and quantity limits therefore keep separate Reject and
        /// Warn flags.
        /// </summary>
        public static readonly PropertyInfo<decimal?> productAmountLimitProperty = RegisterProperty<decimal?>(p => p.ProductAmountLimit);

        public static readonly PropertyInfo<bool> rejectProductAmountProperty = RegisterProperty<bool>(p => p.RejectProductAmount);

        public static readonly PropertyInfo<bool> warnProductAmountProperty = RegisterProperty<bool>(p => p.WarnProductAmount);

        public static readonly PropertyInfo<decimal?> productQuantityLimitProperty = RegisterProperty<decimal?>(p => p.ProductQuantityLimit);

        public static readonly PropertyInfo<bool> rejectProductQuantityProperty = RegisterProperty<bool>(p => p.RejectProductQuantity);

        public static readonly PropertyInfo<bool> warnProductQuantityProperty = RegisterProperty<bool>(p => p.WarnProductQuantity);

        public static readonly PropertyInfo<decimal?> expenseAmountLimitProperty = RegisterProperty<decimal?>(p => p.ExpenseAmountLimit);

        public static readonly PropertyInfo<bool> rejectExpenseAmountProperty = RegisterProperty<bool>(p => p.RejectExpenseAmount);

        public static readonly PropertyInfo<bool> warnExpenseAmountProperty = RegisterProperty<bool>(p => p.WarnExpenseAmount);

        public static readonly PropertyInfo<decimal?> expenseQuantityLimitProperty = RegisterProperty<decimal?>(p => p.ExpenseQuantityLimit);

        public static readonly PropertyInfo<bool> rejectExpenseQuantityProperty = RegisterProperty<bool>(p => p.RejectExpenseQuantity);

        public static readonly PropertyInfo<bool> warnExpenseQuantityProperty = RegisterProperty<bool>(p => p.WarnExpenseQuantity);

        /// <summary>
        /// The fixed-fee and additional-items triplets close the limit block. Each follows the same
        /// layout, with a nullable decimal limit and two flags defaulting to false.
        /// </summary>
        public static readonly PropertyInfo<decimal?> fixedFeeAmountLimitProperty = RegisterProperty<decimal?>(p => p.FixedFeeAmountLimit);

        public static readonly PropertyInfo<bool> rejectFixedFeeAmountProperty = RegisterProperty<bool>(p => p.RejectFixedFeeAmount);

        public static readonly PropertyInfo<bool> warnFixedFeeAmountProperty = RegisterProperty<bool>(p => p.WarnFixedFeeAmount);

        public static readonly PropertyInfo<decimal?> additionalItemsAmountLimitProperty = RegisterProperty<decimal?>(p => p.AdditionalItemsAmountLimit);

        public static readonly PropertyInfo<bool> rejectAdditionalItemsAmountProperty = RegisterProperty<bool>(p => p.RejectAdditionalItemsAmount);

        public static readonly PropertyInfo<bool> warnAdditionalItemsAmountProperty = RegisterProperty<bool>(p => p.WarnAdditionalItemsAmount);


        /// <summary>
        /// The GLA identifiers from here to AdditionalItemsGLAId all wrap Guid?, so any of them can
        /// be left null independently of the others.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid?>> timeGLAIdProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.TimeGLAId);

        public static readonly PropertyInfo<IdentityField<System.Guid?>> requestTimeGLAIdProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.RequestTimeGLAId);

        public static readonly PropertyInfo<IdentityField<System.Guid?>> expenseGLAIdProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.ExpenseGLAId);

        public static readonly PropertyInfo<IdentityField<System.Guid?>> requestProductGLAIdProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.RequestProductGLAId);

        public static readonly PropertyInfo<IdentityField<System.Guid?>> additionalItemsGLAIdProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.AdditionalItemsGLAId);

        /// <summary>
        /// The b-prefixed flags are registered under their names exactly as written, lowercase b
        /// included. CSLA's registered name is that exact string, so any name-based lookup or rule
        /// must match it.
        /// </summary>
        public static readonly PropertyInfo<bool> bAssociateProperty = RegisterProperty<bool>(c => c.bAssociate);

        public static readonly PropertyInfo<bool> bCategoryProperty = RegisterProperty<bool>(c => c.bCategory);

        public static readonly PropertyInfo<bool> bTwoLevelProperty = RegisterProperty<bool>(c => c.bTwoLevel);

        public static readonly PropertyInfo<bool> bContractNumberProperty = RegisterProperty<bool>(c => c.bContractNumber);

        public static readonly PropertyInfo<bool> bContractAmountProperty = RegisterProperty<bool>(c => c.bContractAmount);

        public static readonly PropertyInfo<bool> bContractTypeProperty = RegisterProperty<bool>(c => c.bContractType);

        public static readonly PropertyInfo<bool> bAllowPMTAProperty = RegisterProperty<bool>(c => c.bAllowPMTA);

        public static readonly PropertyInfo<bool> bExpenseGLAProperty = RegisterProperty<bool>(c => c.bExpenseGLA);

        public static readonly PropertyInfo<bool> bAccessProperty = RegisterProperty<bool>(c => c.bAccess);

        public static readonly PropertyInfo<bool> bTaxProperty = RegisterProperty<bool>(c => c.bTax);

        public static readonly PropertyInfo<bool> bBillingRatesProperty = RegisterProperty<bool>(c => c.bBillingRates);

        public static readonly PropertyInfo<bool> bBOOverrideProperty = RegisterProperty<bool>(c => c.bBOOverride);

        public static readonly PropertyInfo<bool> bFixedFeeProperty = RegisterProperty<bool>(c => c.bFixedFee);

        /// <summary>
        /// FFStartDate, ExpStartDate and ResStartDate are SmartDates placed among the b-prefixed
        /// flags. Each sits next to a flag of related name (bFixedFee, bProduct, bResource) but is
        /// stored and tracked on its own.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> FFStartDateProperty = RegisterProperty<SmartDate>(c => c.FFStartDate);

        public static readonly PropertyInfo<bool> bScheduleItemsProperty = RegisterProperty<bool>(c => c.bScheduleItems);

        public static readonly PropertyInfo<bool> bReqBRuleProperty = RegisterProperty<bool>(c => c.bReqBRule);

        public static readonly PropertyInfo<bool> bProductProperty = RegisterProperty<bool>(c => c.bProduct);

        public static readonly PropertyInfo<SmartDate> ExpStartDateProperty = RegisterProperty<SmartDate>(c => c.ExpStartDate);

        public static readonly PropertyInfo<bool> bResourceProperty = RegisterProperty<bool>(c => c.bResource);

        public static readonly PropertyInfo<SmartDate> ResStartDateProperty = RegisterProperty<SmartDate>(c => c.ResStartDate);

        public static readonly PropertyInfo<bool> bSupportProperty = RegisterProperty<bool>(c => c.bSupport);

        public static readonly PropertyInfo<bool> bCustomerTextProperty = RegisterProperty<bool>(c => c.bCustomerText);

        /// <summary>
        /// The invoice email fields To, Cc, Subject and Comment are registered as plain strings.
        /// Registration alone performs no address or format checking.
        /// </summary>
        public static readonly PropertyInfo<string> InvoiceEmailToProperty = RegisterProperty<string>(p => p.InvoiceEmailTo);

        public static readonly PropertyInfo<string> InvoiceEmailCcProperty = RegisterProperty<string>(p => p.InvoiceEmailCc);

        public static readonly PropertyInfo<string> InvoiceEmailSubjectProperty = RegisterProperty<string>(p => p.InvoiceEmailSubject);

        public static readonly PropertyInfo<string> InvoiceEmailCommentProperty = RegisterProperty<string>(p => p.InvoiceEmailComment);

        /// <summary>
        /// MainContactPrefix, MainContactSuffix, MainContactPrimaryPhone and ClientMainPhone are
        /// plain strings held directly on the engagement.
        /// </summary>
        public static readonly PropertyInfo<string> MainContactPrefixProperty = RegisterProperty<string>(c => c.MainContactPrefix);

        public static readonly PropertyInfo<string> MainContactSuffixProperty = RegisterProperty<string>(c => c.MainContactSuffix);

        public static readonly PropertyInfo<string> MainContactPrimaryPhoneProperty = RegisterProperty<string>(c => c.MainContactPrimaryPhone);

        public static readonly PropertyInfo<string> ClientMainPhoneProperty = RegisterProperty<string>(c => c.ClientMainPhone);

        public static readonly PropertyInfo<bool> CustAccessProperty = RegisterProperty<bool>(c => c.CustAccess);

        public static readonly PropertyInfo<bool> MainContactAvailableProperty = RegisterProperty<bool>(c => c.MainContactAvailable);

        /// <summary>
        /// AssociatedEngagementAvailable and MainEngagementAccess are ints while the neighbouring
        /// access fields are bools, so these two can represent more than a yes/no state.
        /// </summary>
        public static readonly PropertyInfo<int> AssociatedEngagementAvailableProperty = RegisterProperty<int>(c => c.AssociatedEngagementAvailable);

        public static readonly PropertyInfo<int> MainEngagementAccessProperty = RegisterProperty<int>(c => c.MainEngagementAccess);
        /// <summary>
        /// Calling RegisterProperty through the qualified base type reaches the same static method
        /// as the unqualified calls elsewhere, since the class derives from
        /// CPBusinessBase&lt;EngagementEntity&gt;.
        /// </summary>
        public static readonly PropertyInfo<bool> WorkPerformedforAccessProperty = CPBusinessBase<EngagementEntity>.RegisterProperty<bool>(c => c.WorkPerformedforAccess);
        public static readonly PropertyInfo<decimal?> SplitPercentProperty = RegisterProperty<decimal?>(c => c.SplitPercent);
        public static readonly PropertyInfo<bool> OpportunityAccessProperty = RegisterProperty<bool>(c => c.OpportunityAccess);

        /// <summary>
        /// The Budget registrations use nullable types, including bool?. BudgetAllowEditToAll and
        /// BudgetAvailableToAll can therefore be null as well as true or false, and a null value is
        /// kept separate from false.
        /// </summary>
        public static readonly PropertyInfo<Guid?> BudgetIdProperty = RegisterProperty<Guid?>(c => c.BudgetId);
        public static readonly PropertyInfo<bool?> BudgetAllowEditToAllProperty = RegisterProperty<bool?>(c => c.BudgetAllowEditToAll);
        public static readonly PropertyInfo<bool?> BudgetAvailableToAllProperty = RegisterProperty<bool?>(c => c.BudgetAvailableToAll);
        public static readonly PropertyInfo<Guid?> BudgetCreatorProperty = RegisterProperty<Guid?>(c => c.BudgetCreator);
        /// <summary>
        /// CostRateToUse is a bool, unlike BillingRateToUse, which is an int.
        /// </summary>
        public static readonly PropertyInfo<bool> CostRateToUseProperty = RegisterProperty<bool>(p => p.CostRateToUse);

        public static readonly PropertyInfo<bool> RecognizeRevenueProperty = RegisterProperty<bool>(p => p.RecognizeRevenue);

        /// <summary>
        /// EngagementAvailableTo and EngagementAllowEditTo below share the type
        /// EngagementAvailableToEntityList but are two distinct properties. Each has its own slot,
        /// so the two lists are held separately.
        /// </summary>
        public static readonly PropertyInfo<EngagementAvailableToEntityList> EngagementAvailableToProperty =
            RegisterProperty<EngagementAvailableToEntityList>(p => p.EngagementAvailableTo);

        public static readonly PropertyInfo<EngagementAvailableToEntityList> EngagementAllowEditToProperty =
            RegisterProperty<EngagementAvailableToEntityList>(p => p.EngagementAllowEditTo);

        /// <summary>
        /// EngagementTaxation holds a single entity rather than a list. Values whose types are CSLA
        /// editable objects are tracked by the field manager as children, which folds their state
        /// into the parent's.
        /// </summary>
        public static readonly PropertyInfo<EngagementTaxationEntity> EngagementTaxationProperty =
            RegisterProperty<EngagementTaxationEntity>(p => p.EngagementTaxation);

        public static readonly PropertyInfo<EngagementAuditEntityList> EngagementAuditProperty =
    RegisterProperty<EngagementAuditEntityList>(c => c.EngagementAudit);

        /// <summary>
        /// The static field is named AttachmentsProperty but registers the property
        /// EngagementAttachments. Code inside the class must use this field name, while CSLA knows
        /// the property as EngagementAttachments.
        /// </summary>
        public static readonly PropertyInfo<Albezo.BusinessServices.Shared.KnowledgeManagementAttachmentList> AttachmentsProperty = 
        CPBusinessBase<EngagementEntity>.RegisterProperty<Albezo.BusinessServices.Shared.KnowledgeManagementAttachmentList>(t => t.EngagementAttachments);

        /// <summary>
        /// EngagementAndParentArchived is registered like the other collection properties.
        /// </summary>
        public static readonly PropertyInfo<EngagementAndParentArchivedList> EngagementAndParentArchivedProperty =
            RegisterProperty<EngagementAndParentArchivedList>(p => p.EngagementAndParentArchived);

        /// <summary>
        /// TeamFolders uses a list type from another namespace, qualified in full here.
        /// </summary>
        public static readonly PropertyInfo<Albezo.BusinessServices.TeamFolder.TeamFolderEntityList> TeamFoldersProperty =
        CPBusinessBase<EngagementEntity>.RegisterProperty<Albezo.BusinessServices.TeamFolder.TeamFolderEntityList>(t => t.TeamFolders);

        /// <summary>
        /// SplitBillingRule pairs with the SplitBilling, MainEngagementId and SplitPercent fields
        /// registered earlier but is stored as its own list.
        /// </summary>
        public static readonly PropertyInfo<SplitBillingRuleEntityList> SplitBillingRuleProperty =
            RegisterProperty<SplitBillingRuleEntityList>(c => c.SplitBillingRule);

        /// <summary>
        /// SLA is registered under its name exactly as written.
        /// </summary>
        public static readonly PropertyInfo<SLAEntityList> SLAProperty = RegisterProperty<SLAEntityList>(c => c.SLA);


        /// <summary>
        /// RequestBillingRule and ProjectedResource below are further list-valued properties with
        /// the same registration form as the other collections.
        /// </summary>
        public static readonly PropertyInfo<RequestBillingRuleEntityList> RequestBillingRuleProperty =
                    RegisterProperty<RequestBillingRuleEntityList>(c => c.RequestBillingRule);

        public static readonly PropertyInfo<ProjectedResourceEntityList> ProjectedResourceProperty =
            RegisterProperty<ProjectedResourceEntityList>(c => c.ProjectedResource);

        /// <summary>
        /// RecordLock registers a lock entity from the common services library. It is stored in the
        /// field manager alongside the engagement's own data through the same qualified
        /// RegisterProperty call used for TeamFolders.
        /// </summary>
        public static readonly PropertyInfo<Albezo.CommonServices.Locking.RecordLockEntity> RecordLockProperty =
    CPBusinessBase<EngagementEntity>.RegisterProperty<Albezo.CommonServices.Locking.RecordLockEntity>(p => p.RecordLock);
    }
}
