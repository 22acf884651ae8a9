/*
 * Exposes one engagement record as a business object whose values are kept by the base class, not
 * by backing fields here. Every public property reads through the inherited GetProperty and writes
 * through SetProperty. Each accessor names a registered property info field, so all assignments go
 * through the base class. Six properties have only a getter, so they cannot be assigned through
 * the property: the creation and update stamps and the two invoice approver delegates. MetaData
 * fetches metadata keyed by the class name on every read. Nothing here orders calls or touches
 * storage: the accessors only hand values to and from the base class.
 */
using System;
using System.Data.SqlClient;

using Csla;

using Albezo.CommonServices.BO.DataTypes;

namespace Albezo.BusinessServices.Engagement
{
    [Serializable()]
    public partial class EngagementEntity
    	: CommonServices.BO.CPBusinessBase<EngagementEntity>,
		  CommonServices.BO.IChangeTracking,
		  CommonServices.BO.IPropertyTracking,
		  CommonServices.BO.IMetadata
    {
        private const String NULLID = "00000000-0000-0000-0000-000000000000";

    public CommonServices.MetaDataV2.MetaDataEntityList MetaData
    {
        get
        {
            // A new MetadataCache is built on every read of MetaData, so reading it in a loop
            // repeats the construction and lookup each time; keep the returned list in a local
            // when it is needed more than once.
            var cache = new CommonServices.MetaDataV2.MetadataCache();
            // nameof turns into the literal class name at compile time, so the lookup key follows
            // the class name; renaming the class changes the key that is asked for.
            return cache.Get(nameof(EngagementEntity));
        }
    }
		#region Properties

		//Identity

		public System.Guid EngagementId
		{
			// Each getter and its setter must name the same property info field; if they named
			// different ones, a write would go into one slot while reads came from another.
			get { return GetProperty(engagementIdProperty); }
			// The value type is a plain Guid, which cannot hold null, so "no engagement" has to be
			// represented by some Guid value rather than by null.
			set { SetProperty(engagementIdProperty, value); }
		}

		public System.Guid ParentEngagementId
		{
			// The field is written ParentEngagementIdProperty, with a capital P unlike most of its
			// neighbours; a rename has to change the getter and setter together.
			get { return GetProperty(ParentEngagementIdProperty); }
			set { SetProperty(ParentEngagementIdProperty, value); }
		}

		//Creation

		public SmartDate CreatedOn
		{
			// Getter only: the creation date cannot be set through this property, so its value has
			// to be put into the slot by code inside the class hierarchy. SmartDate can hold an
			// empty date, so a date that was never set does not need Nullable.
			get { return GetProperty(createdOnProperty); }
		}

		public Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid> CreatedBy
		{
			// Read-only like CreatedOn; its wrapped type is a non-nullable Guid.
			get { return GetProperty(createdByProperty); }
		}

		//Updates

		public SmartDate UpdatedOn
		{
			// Read-only, and paired with UpdatedBy in the same way that CreatedOn is paired with
			// CreatedBy.
			get { return GetProperty(updatedOnProperty); }
		}

		public Albezo.CommonServices.BO.DataTypes.IdentityField<Nullable<System.Guid>> UpdatedBy
		{
			// The wrapped type is Nullable<Guid>, unlike CreatedBy's Guid, so this field can carry
			// no identity at all while CreatedBy always wraps some Guid.
			get { return GetProperty(updatedByProperty); }
		}

		//Basic

		public Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid> CustomerId
		{
			// Settable, and the wrapped type is a non-nullable Guid, the same as CreatedBy.
			get { return GetProperty(customerIdProperty); }
			set { SetProperty(customerIdProperty, value); }
		}

		public String Name
		{
			// A reference-typed string, so the getter may return null or an empty string, whatever
			// was last stored or loaded; callers that format it should handle both.
			get { return GetProperty(nameProperty); }
			set { SetProperty(nameProperty, value); }
		}

		public String Description
		{
			get { return GetProperty(descriptionProperty); }
			set { SetProperty(descriptionProperty, value); }
		}

		public Albezo.CommonServices.BO.DataTypes.IdentityField<Nullable<System.Guid>> BillingManagerId
		{
			// The wrapped Guid is nullable here, so a billing manager can be absent; CustomerId's
			// wrapped Guid is not nullable.
			get { return GetProperty(billingManagerIdProperty); }
			set { SetProperty(billingManagerIdProperty, value); }
		}

		public Albezo.CommonServices.BO.DataTypes.IdentityField<String> EngagementStatus
		{
			// Unlike the Guid-based identity fields, this one wraps a String, so its identifier is
			// text.
			get { return GetProperty(engagementStatusProperty); }
			set { SetProperty(engagementStatusProperty, value); }
		}

		public Albezo.CommonServices.BO.DataTypes.IdentityField<Nullable<System.Guid>> LineOfBusiness
		{
			get { return GetProperty(lineOfBusinessProperty); }
			set { SetProperty(lineOfBusinessProperty, value); }
		}

		public String ContractNumber
		{
			get { return GetProperty(contractNumberProperty); }
			set { SetProperty(contractNumberProperty, value); }
		}

		public Albezo.CommonServices.BO.DataTypes.IdentityField<Nullable<System.Guid>> ContractType
		{
			get { return GetProperty(contractTypeProperty); }
			set { SetProperty(contractTypeProperty, value); }
		}

		public Nullable<decimal> ContractAmount
		{
			// Nullable decimal, so null (nothing entered) stays distinct from 0m; for example,
			// ContractAmount.GetValueOrDefault() gives 0 for both null and 0m, which hides the
			// difference.
			get { return GetProperty(contractAmountProperty); }
			set { SetProperty(contractAmountProperty, value); }
		}

		public SmartDate EffectiveDate
		{
			// SmartDate, like CreatedOn, so an empty effective date can be stored without
			// Nullable; these accessors do not compare it with ContractEndDate.
			get { return GetProperty(effectiveDateProperty); }
			set { SetProperty(effectiveDateProperty, value); }
		}

		public Albezo.CommonServices.BO.DataTypes.IdentityField<Nullable<System.Guid>> BillingOfficeId
		{
			get { return GetProperty(billingOfficeIdProperty); }
			set { SetProperty(billingOfficeIdProperty, value); }
		}

		public Albezo.CommonServices.BO.DataTypes.IdentityField<String> BillingCurrency
		{
			get { return GetProperty(billingCurrencyProperty); }
			set { SetProperty(billingCurrencyProperty, value); }
		}

		public Albezo.CommonServices.BO.DataTypes.IdentityField<Nullable<System.Guid>> PaymentTerms
		{
			get { return GetProperty(paymentTermsProperty); }
			set { SetProperty(paymentTermsProperty, value); }
		}

		public String OtherBillingInformation
		{
			get { return GetProperty(otherBillingInformationProperty); }
			set { SetProperty(otherBillingInformationProperty, value); }
		}

		public Albezo.CommonServices.BO.DataTypes.IdentityField<String> BillingType
		{
			get { return GetProperty(billingTypeProperty); }
			set { SetProperty(billingTypeProperty, value); }
		}

		public Albezo.CommonServices.BO.DataTypes.IdentityField<String> ExpenseBillingType
		{
			get { return GetProperty(expenseBillingTypeProperty); }
			set { SetProperty(expenseBillingTypeProperty, value); }
		}

		public Nullable<decimal> ExpenseBillingPercentage
		{
			// Stored exactly as given through SetProperty; the accessor itself does not scale the
			// value, so 15 stays 15 and does not become 0.15.
			get { return GetProperty(expenseBillingPercentageProperty); }
			set { SetProperty(expenseBillingPercentageProperty, value); }
		}

		public bool InvoiceMaximum
		{
			// This flag and MaximumAmount are separate slots, so setting either one leaves the
			// other as it was.
			get { return GetProperty(invoiceMaximumProperty); }
			set { SetProperty(invoiceMaximumProperty, value); }
		}

		public bool TaxOnSum
		{
			// Uses the capitalised TaxOnSumProperty field, and the getter and setter share it, as
			// in ParentEngagementId.
			get { return GetProperty(TaxOnSumProperty); }
			set { SetProperty(TaxOnSumProperty, value); }
		}

		public Nullable<decimal> MaximumAmount
		{
			// Nullable, so a maximum flag can be true while this amount is still null; these
			// accessors do not link the two.
			get { return GetProperty(maximumAmountProperty); }
			set { SetProperty(maximumAmountProperty, value); }
		}

		public bool PreventTaxChanges
		{
			get { return GetProperty(preventTaxChangesProperty); }
			set { SetProperty(preventTaxChangesProperty, value); }
		}

		public Albezo.CommonServices.BO.DataTypes.IdentityField<Nullable<System.Guid>> MainContact
		{
			get { return GetProperty(mainContactProperty); }
			set { SetProperty(mainContactProperty, value); }
		}

		public bool Billable
		{
			get { return GetProperty(billableProperty); }
			set { SetProperty(billableProperty, value); }
		}

		public Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid> ExpenseApproverId
		{
			// The approver ids through TimeApproverID wrap a non-nullable Guid, while
			// SecondLevelApprover wraps a nullable one; keep that difference in mind when
			// comparing them to "no approver".
			get { return GetProperty(expenseApproverIdProperty); }
			set { SetProperty(expenseApproverIdProperty, value); }
		}

		public Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid> AltExpenseApprover
		{
			get { return GetProperty(altExpenseApproverProperty); }
			set { SetProperty(altExpenseApproverProperty, value); }
		}

		public bool ExpenseApprovalDelegated
		{
			// A delegation flag and the DelegateExpenseApproverId it relates to by name are
			// separate slots, so setting one does not set or clear the other here.
			get { return GetProperty(expenseApprovalDelegatedProperty); }
			set { SetProperty(expenseApprovalDelegatedProperty, value); }
		}

		public Nullable<decimal> ExpenseMinimum
		{
			get { return GetProperty(expenseMinimumProperty); }
			set { SetProperty(expenseMinimumProperty, value); }
		}

		public bool UseTwoLevelApproval
		{
			// Turning this on does not fill SecondLevelApprover; both are kept independently by
			// the base class.
			get { return GetProperty(useTwoLevelApprovalProperty); }
			set { SetProperty(useTwoLevelApprovalProperty, value); }
		}

		public Albezo.CommonServices.BO.DataTypes.IdentityField<Nullable<System.Guid>> SecondLevelApprover
		{
			// Nullable wrapped Guid, so the second-level approver can be absent even while
			// UseTwoLevelApproval is true.
			get { return GetProperty(secondLevelApproverProperty); }
			set { SetProperty(secondLevelApproverProperty, value); }
		}

		public bool UseTwoLevelOnContractOverage
		{
			get { return GetProperty(useTwoLevelOnContractOverageProperty); }
			set { SetProperty(useTwoLevelOnContractOverageProperty, value); }
		}

		public bool UseTwoLevelOnWOffs
		{
			get { return GetProperty(useTwoLevelOnWOffsProperty); }
			set { SetProperty(useTwoLevelOnWOffsProperty, value); }
		}

		public Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid> TimeApproverID
		{
			// Non-nullable wrapped Guid, unlike DefaultBillingRole just below it.
			get { return GetProperty(timeApproverIDProperty); }
			set { SetProperty(timeApproverIDProperty, value); }
		}

		public Albezo.CommonServices.BO.DataTypes.IdentityField<Nullable<System.Guid>> DefaultBillingRole
		{
			// Nullable wrapped Guid, so no default billing role is a valid stored state.
			get { return GetProperty(defaultBillingRoleProperty); }
			set { SetProperty(defaultBillingRoleProperty, value); }
		}

		public bool Overtime
		{
			get { return GetProperty(overtimeProperty); }
			set { SetProperty(overtimeProperty, value); }
		}

		public Nullable<decimal> OvertimePercentage
		{
			// Nullable decimal kept apart from the Overtime flag; false with a stored percentage,
			// or true with null, are both possible in the slots.
			get { return GetProperty(overtimePercentageProperty); }
			set { SetProperty(overtimePercentageProperty, value); }
		}

		public bool AllowProjectOveride
		{
			get { return GetProperty(allowProjectOverideProperty); }
			set { SetProperty(allowProjectOverideProperty, value); }
		}

		public Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid> AltTimeApproverID
		{
			get { return GetProperty(altTimeApproverIDProperty); }
			set { SetProperty(altTimeApproverIDProperty, value); }
		}

		public bool TimeApprovalDelegated
		{
			get { return GetProperty(timeApprovalDelegatedProperty); }
			set { SetProperty(timeApprovalDelegatedProperty, value); }
		}

		public bool AltTimeApproverDelegated
		{
			get { return GetProperty(altTimeApproverDelegatedProperty); }
			set { SetProperty(altTimeApproverDelegatedProperty, value); }
		}

		public Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid> DelegateAltTimeApproverId
		{
			// The delegate id properties in this group all wrap non-nullable Guids, while their
			// delegation flags are plain bools.
			get { return GetProperty(delegateAltTimeApproverIdProperty); }
			set { SetProperty(delegateAltTimeApproverIdProperty, value); }
		}

		public Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid> DelegateTimeApproverId
		{
			get { return GetProperty(delegateTimeApproverIdProperty); }
			set { SetProperty(delegateTimeApproverIdProperty, value); }
		}

		public bool AltExpenseApprovalDelegated
		{
			get { return GetProperty(altExpenseApprovalDelegatedProperty); }
			set { SetProperty(altExpenseApprovalDelegatedProperty, value); }
		}

		public Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid> DelegateExpenseApproverId
		{
			get { return GetProperty(delegateExpenseApproverIdProperty); }
			set { SetProperty(delegateExpenseApproverIdProperty, value); }
		}

		public Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid> DelegateAltExpenseApproverId
		{
			get { return GetProperty(delegateAltExpenseApproverIdProperty); }
			set { SetProperty(delegateAltExpenseApproverIdProperty, value); }
		}

		public SmartDate ContractEndDate
		{
			// SmartDate, so an empty end date is representable in the same way as EffectiveDate.
			get { return GetProperty(contractEndDateProperty); }
			set { SetProperty(contractEndDateProperty, value); }
		}

		public bool AvailableToAll
		{
			get { return GetProperty(availableToAllProperty); }
			set { SetProperty(availableToAllProperty, value); }
		}

		public Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid> OpportunityId
		{
			get { return GetProperty(opportunityIdProperty); }
			set { SetProperty(opportunityIdProperty, value); }
		}

		public bool ForceFixedFeeSelection
		{
			get { return GetProperty(forceFixedFeeSelectionProperty); }
			set { SetProperty(forceFixedFeeSelectionProperty, value); }
		}

		public bool Deleted
		{
			get { return GetProperty(deletedProperty); }
			set { SetProperty(deletedProperty, value); }
		}

		public bool ShowNetTax
		{
			get { return GetProperty(showNetTaxProperty); }
			set { SetProperty(showNetTaxProperty, value); }
		}

		public Nullable<System.Guid> NetTax
		{
			// Plain Nullable<Guid> rather than an IdentityField wrapper, so it carries only the
			// raw id or null.
			get { return GetProperty(netTaxProperty); }
			set { SetProperty(netTaxProperty, value); }
		}

		public bool RRDel
		{
			// Names starting with RR are kept as they stand; each is a separate bool slot with no
			// coupling in these accessors.
			get { return GetProperty(rRDelProperty); }
			set { SetProperty(rRDelProperty, value); }
		}

		public bool RRChg
		{
			get { return GetProperty(rRChgProperty); }
			set { SetProperty(rRChgProperty, value); }
		}

		public bool RRExpChg
		{
			get { return GetProperty(rRExpChgProperty); }
			set { SetProperty(rRExpChgProperty, value); }
		}

		public bool RROn
		{
			get { return GetProperty(rROnProperty); }
			set { SetProperty(rROnProperty, value); }
		}

		public SmartDate RRAfterDate
		{
			// SmartDate for this RR group, so it can be empty while RROn is true or false.
			get { return GetProperty(rRAfterDateProperty); }
			set { SetProperty(rRAfterDateProperty, value); }
		}

		public Nullable<decimal> TotRev
		{
			// The revenue amounts from here to RevAdjTotal are nullable decimals; null and 0m are
			// different stored states for each.
			get { return GetProperty(totRevProperty); }
			set { SetProperty(totRevProperty, value); }
		}

		public Nullable<decimal> Lm
		{
			get { return GetProperty(lmProperty); }
			set { SetProperty(lmProperty, value); }
		}

		public Nullable<decimal> Rraf
		{
			get { return GetProperty(rrafProperty); }
			set { SetProperty(rrafProperty, value); }
		}

		public Nullable<decimal> Ppc
		{
			get { return GetProperty(ppcProperty); }
			set { SetProperty(ppcProperty, value); }
		}

		public Nullable<decimal> RevPrev
		{
			get { return GetProperty(revPrevProperty); }
			set { SetProperty(revPrevProperty, value); }
		}

		public SmartDate RevPrevDate
		{
			// Each revenue date is a SmartDate held apart from its amount, so an amount can be set
			// while its date is empty, and the reverse.
			get { return GetProperty(revPrevDateProperty); }
			set { SetProperty(revPrevDateProperty, value); }
		}

		public Nullable<decimal> RevTent
		{
			get { return GetProperty(revTentProperty); }
			set { SetProperty(revTentProperty, value); }
		}

		public Nullable<decimal> RevRec
		{
			get { return GetProperty(revRecProperty); }
			set { SetProperty(revRecProperty, value); }
		}

		public SmartDate RevRecDate
		{
			get { return GetProperty(revRecDateProperty); }
			set { SetProperty(revRecDateProperty, value); }
		}

		public Nullable<decimal> RevAdjTotal
		{
			get { return GetProperty(revAdjTotalProperty); }
			set { SetProperty(revAdjTotalProperty, value); }
		}

		public Albezo.CommonServices.BO.DataTypes.IdentityField<Nullable<System.Guid>> Invoiceformatid
		{
			// Nullable wrapped Guid, so an engagement can carry no invoice format id.
			get { return GetProperty(invoiceformatidProperty); }
			set { SetProperty(invoiceformatidProperty, value); }
		}

		public Albezo.CommonServices.BO.DataTypes.IdentityField<String> LanguagePreference
		{
			// Wraps a String, like EngagementStatus and BillingCurrency.
			get { return GetProperty(languagePreferenceProperty); }
			set { SetProperty(languagePreferenceProperty, value); }
		}

		public Nullable<int> UseAddress
		{
			// Nullable<int>, so null (no choice stored) stays distinct from 0.
			get { return GetProperty(useAddressProperty); }
			set { SetProperty(useAddressProperty, value); }
		}

		public bool CostCenterType
		{
			// Stores only true or false, whatever the name suggests.
			get { return GetProperty(costCenterTypeProperty); }
			set { SetProperty(costCenterTypeProperty, value); }
		}

		public Albezo.CommonServices.BO.DataTypes.IdentityField<String> ExpenseGLA
		{
			get { return GetProperty(expenseGLAProperty); }
			set { SetProperty(expenseGLAProperty, value); }
		}

		public Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid> DrGLTime
		{
			// DrGLTime and CrGLTime wrap non-nullable Guids, while ExpenseGLA wraps a String.
			get { return GetProperty(drGLTimeProperty); }
			set { SetProperty(drGLTimeProperty, value); }
		}

		public Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid> CrGLTime
		{
			get { return GetProperty(crGLTimeProperty); }
			set { SetProperty(crGLTimeProperty, value); }
		}

		public bool RRTimeChg
		{
			get { return GetProperty(rRTimeChgProperty); }
			set { SetProperty(rRTimeChgProperty, value); }
		}

		public bool EnableBatchInvoice
		{
			get { return GetProperty(enableBatchInvoiceProperty); }
			set { SetProperty(enableBatchInvoiceProperty, value); }
		}

		public bool EnableProjectTimeApproval
		{
			get { return GetProperty(enableProjectTimeApprovalProperty); }
			set { SetProperty(enableProjectTimeApprovalProperty, value); }
		}

		public bool AllowEditToAll
		{
			get { return GetProperty(allowEditToAllProperty); }
			set { SetProperty(allowEditToAllProperty, value); }
		}

		public Albezo.CommonServices.BO.DataTypes.IdentityField<Nullable<System.Guid>> AssociatedWorkgroup
		{
			// Nullable wrapped Guid, so no associated workgroup is a valid state.
			get { return GetProperty(associatedWorkgroupProperty); }
			set { SetProperty(associatedWorkgroupProperty, value); }
		}

		public bool AllowHDOverride
		{
			get { return GetProperty(allowHDOverrideProperty); }
			set { SetProperty(allowHDOverrideProperty, value); }
		}

		public String AlternateName
		{
			get { return GetProperty(alternateNameProperty); }
			set { SetProperty(alternateNameProperty, value); }
		}

		public String FullName
		{
			// FullName and AlternateName are separate strings; setting Name does not update
			// FullName in these accessors.
			get { return GetProperty(fullNameProperty); }
			set { SetProperty(fullNameProperty, value); }
		}

		public Albezo.CommonServices.BO.DataTypes.IdentityField<Nullable<System.Guid>> HelpDeskId
		{
			// Nullable wrapped Guid, so the help desk id can be absent.
			get { return GetProperty(helpDeskIdProperty); }
			set { SetProperty(helpDeskIdProperty, value); }
		}

		public bool OverrideTaskRestriction
		{
			get { return GetProperty(overrideTaskRestrictionProperty); }
			set { SetProperty(overrideTaskRestrictionProperty, value); }
		}

		public bool AllowPrjMgrBillCont
		{
			get { return GetProperty(allowPrjMgrBillContProperty); }
			set { SetProperty(allowPrjMgrBillContProperty, value); }
		}

		public bool Template
		{
			get { return GetProperty(templateProperty); }
			set { SetProperty(templateProperty, value); }
		}

		public Albezo.CommonServices.BO.DataTypes.IdentityField<Nullable<System.Guid>> AssociatedEngagement
		{
			// Nullable wrapped Guid, so no associated engagement is a valid state;
			// ParentEngagementId and MainEngagementId are held in their own slots.
			get { return GetProperty(associatedEngagementProperty); }
			set { SetProperty(associatedEngagementProperty, value); }
		}

		public Int16 Lcid
		{
			// Int16 covers -32768 to 32767; an int must be cast to assign it, and 40000 cast
			// unchecked wraps to -25536.
			get { return GetProperty(lcidProperty); }
			set { SetProperty(lcidProperty, value); }
		}

		public Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid> DelegateInvoiceApproverID
		{
			// Getter only, like the creation and update stamps, so the delegate invoice approver
			// cannot be assigned through this property.
			get { return GetProperty(delegateInvoiceApproverIDProperty); }
		}

		public Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid> DelegateSLInvoiceApproverID
		{
			// Read-only in the same way as DelegateInvoiceApproverID, with its own slot.
			get { return GetProperty(delegateSLInvoiceApproverIDProperty); }
		}

		public Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid> WorkPerformedFor
		{
			// Non-nullable wrapped Guid, the same as AdditionalContactId and InternalContactId
			// below.
			get { return GetProperty(workPerformedForProperty); }
			set { SetProperty(workPerformedForProperty, value); }
		}

		public Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid> AdditionalContactId
		{
			get { return GetProperty(additionalContactIdProperty); }
			set { SetProperty(additionalContactIdProperty, value); }
		}

		public Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid> InternalContactId
		{
			get { return GetProperty(internalContactIdProperty); }
			set { SetProperty(internalContactIdProperty, value); }
		}

		public String UserDefinedEngagementId
		{
			// A string id held apart from the Guid EngagementId; the accessors do not derive one
			// from the other.
			get { return GetProperty(userDefinedEngagementIdProperty); }
			set { SetProperty(userDefinedEngagementIdProperty, value); }
		}

		public bool AllLocations
		{
			get { return GetProperty(allLocationsProperty); }
			set { SetProperty(allLocationsProperty, value); }
		}

		public bool AllWorkCodes
		{
			get { return GetProperty(allWorkCodesProperty); }
			set { SetProperty(allWorkCodesProperty, value); }
		}

		public bool FedAudit
		{
			get { return GetProperty(fedAuditProperty); }
			set { SetProperty(fedAuditProperty, value); }
		}

		public SmartDate AuditEnabledDate
		{
			get { return GetProperty(auditEnabledDateProperty); }
			set { SetProperty(auditEnabledDateProperty, value); }
		}

		public String InvoiceComments
		{
			get { return GetProperty(invoiceCommentsProperty); }
			set { SetProperty(invoiceCommentsProperty, value); }
		}

		public bool SplitBilling
		{
			// This flag, MainEngagementId and SplitChangeDate are independent slots, so turning it
			// off does not clear the main engagement id or the date.
			get { return GetProperty(splitBillingProperty); }
			set { SetProperty(splitBillingProperty, value); }
		}

		public Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid> MainEngagementId
		{
			// Non-nullable wrapped Guid, unlike the nullable AssociatedEngagement.
			get { return GetProperty(mainEngagementIdProperty); }
			set { SetProperty(mainEngagementIdProperty, value); }
		}

		public SmartDate SplitChangeDate
		{
			// SmartDate, so an empty change date can be stored when split billing was never
			// changed.
			get { return GetProperty(splitChangeDateProperty); }
			set { SetProperty(splitChangeDateProperty, value); }
		}

		public String UserMetaTags
		{
			// Free-form string passed straight through to the base class; the accessor does not
			// parse or split tags.
			get { return GetProperty(userMetaTagsProperty); }
			set { SetProperty(userMetaTagsProperty, value); }
		}

        #endregion
    }
}
