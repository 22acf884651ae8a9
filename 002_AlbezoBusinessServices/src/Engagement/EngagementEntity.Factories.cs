/*
 * Creates and loads EngagementEntity objects through the CSLA data portal, and re-validates linked
 * properties whenever one of them changes. Each static factory wraps its arguments in a criteria
 * object and passes it to DataPortal.Create or DataPortal.Fetch, which picks the matching data
 * portal method by criteria type. PropertyHasChanged runs the base handling first, then switches
 * on the changed property's name and calls CheckRules on the properties whose rules depend on it.
 * Most entries come in symmetric pairs or groups, so a rule that compares two fields is
 * re-evaluated whichever side the user edits.
 */
using System;
using System.Collections.Generic;
using System.Security.Permissions;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices;
using System.Data.SqlClient;
using Albezo.CommonServices.Enumerations;
using System.ComponentModel;
using FluentValidation;
using FluentValidation.Results;
using Albezo.BusinessServices.Publishers;

namespace Albezo.BusinessServices.Engagement
{
    public partial class EngagementEntity : CPBusinessBase<EngagementEntity>, Albezo.CommonServices.BO.IChangeTracking, IPropertyTracking, IMetadata
    {
        /// <summary>
        /// Get-only and set to an empty list when the object is built, so the reference cannot be
        /// replaced but anyone holding the entity can add to or clear its contents.
        /// </summary>
        public IList<DemandChange> DemandChanges { get; } = new List<DemandChange>();

        /// <summary>
        /// Default constructor, required for CSLA
        /// </summary>
        public EngagementEntity()
        {
            // Turns off CSLA's IEditableObject support, so BeginEdit, CancelEdit and EndEdit calls
            // from data-bound UI controls do not start n-level undo snapshots on this object.
            DisableIEditableObject = true;
        }

        /// <summary>
        /// Generates a fresh Guid on each call, so every new engagement gets a distinct id. Use the
        /// overload below when the caller must know or choose the id beforehand.
        /// </summary>
        public static EngagementEntity NewEngagement() { return NewEngagement(Guid.NewGuid()); }

        /// <summary>
        /// The Guid is passed through unchanged in a SingleCriteria. Nothing here rejects
        /// Guid.Empty or a duplicate id; any such check would have to happen in the data portal
        /// create method that receives this criteria type.
        /// </summary>
        public static EngagementEntity NewEngagement(Guid newEngagementEntityId) { return DataPortal.Create<EngagementEntity>(new SingleCriteria<EngagementEntity, Guid>(newEngagementEntityId)); }

        /// <summary>
        /// Uses its own criteria type, so the data portal sends it to a different create routine
        /// than a plain new engagement. It carries both the id for the new record and the id of the
        /// engagement to copy from.
        /// </summary>
        public static EngagementEntity CopyEngagement(Guid newEngagementId, Guid parentEngagementId) { return DataPortal.Create<EngagementEntity>(new CriteriaCopyEngagement(newEngagementId, parentEngagementId)); }

        /// <summary>
        /// Like the other creators, this only packages the two ids. Any lookup of the opportunity
        /// happens in the create method that matches CriteriaCreateFromOpportunity.
        /// </summary>
        public static EngagementEntity CreateFromOpportunity(Guid newEngagementId, Guid opportunityId) { return DataPortal.Create<EngagementEntity>(new CriteriaCreateFromOpportunity(newEngagementId, opportunityId)); }

        /// <summary>
        /// Packages the new id with the customer id. The customer is not checked here.
        /// </summary>
        public static EngagementEntity CreateFromCustomer(Guid newEngagementId, Guid customerId) { return DataPortal.Create<EngagementEntity>(new CriteriaCreateFromCustomer(newEngagementId, customerId)); }

        /// <summary>
        /// Unlike CreateFromCustomer, this carries a request id as well as a customer id in one
        /// criteria object.
        /// </summary>
        public static EngagementEntity CreateFromRequest(Guid newEngagementId, Guid requestId, Guid customerId) { return DataPortal.Create<EngagementEntity>(new CriteriaCreateFromRequest(newEngagementId, requestId, customerId)); }

        /// <summary>
        /// Retrieves a Engagement entity
        /// </summary>
        public static EngagementEntity GetEngagement(Guid id) { return DataPortal.Fetch<EngagementEntity>(new SingleCriteria<EngagementEntity, Guid>(id)); }

        /// <summary>
        /// With one argument, GetEngagement(id) binds to the overload above, because C# prefers the
        /// candidate that needs no default parameters. This CriteriaGetEngagement path is reached
        /// only when bypassAccessCheck is passed explicitly.
        /// </summary>
        public static EngagementEntity GetEngagement(Guid id, Boolean bypassAccessCheck = false) { return DataPortal.Fetch<EngagementEntity>(new CriteriaGetEngagement(id, bypassAccessCheck)); }

        protected override void PropertyHasChanged(Csla.Core.IPropertyInfo property)
        {
            // The base handling runs before any dependent rules are re-checked below, so the
            // changed property's own state is settled first.
            base.PropertyHasChanged(property);

            // Matching is on exact, case-sensitive property names such as "Invoiceformatid" and
            // "OverTime". Any name not listed falls through without extra checks. No case sets a
            // property, so the mutual pairs below cannot loop back into this method.
            switch (property.Name)
            {
                // This case and AssociatedEngagement re-check the changed property's own rules.
                // Every other case checks counterpart properties instead.
                case "EngagementId":
                    BusinessRules.CheckRules(engagementIdProperty);
                    break;

                case "AssociatedEngagement":
                    BusinessRules.CheckRules(associatedEngagementProperty);
                    break;

                // CustomerId and WorkPerformedFor each re-check the other, so a rule that relates
                // them is updated from either side.
                case "CustomerId":
                    BusinessRules.CheckRules(workPerformedForProperty);
                    break;

                case "WorkPerformedFor":
                    BusinessRules.CheckRules(customerIdProperty);
                    break;

                // ContractEndDate and EffectiveDate form a pair. Changing either end re-evaluates
                // the rules attached to the other.
                case "ContractEndDate":
                    BusinessRules.CheckRules(effectiveDateProperty);
                    break;

                case "EffectiveDate":
                    BusinessRules.CheckRules(contractEndDateProperty);
                    break;

                // InvoiceMaximum and MaximumAmount re-check each other.
                case "InvoiceMaximum":
                    BusinessRules.CheckRules(maximumAmountProperty);
                    break;

                case "MaximumAmount":
                    BusinessRules.CheckRules(invoiceMaximumProperty);
                    break;

                // TaxOnRecordDate and Invoiceformatid are linked both ways, even though one is a
                // date and the other is named as a format id.
                case "TaxOnRecordDate":
                    BusinessRules.CheckRules(invoiceformatidProperty);
                    break;

                case "Invoiceformatid":
                    BusinessRules.CheckRules(taxOnRecordDateProperty);
                    break;

                // MainContact re-checks Billable, and the Billable case further down re-checks
                // MainContact.
                case "MainContact":
                    BusinessRules.CheckRules(billableProperty);
                    break;

                // AllowEditToAll and AvailableToAll form a mutual pair.
                case "AllowEditToAll":
                    BusinessRules.CheckRules(availableToAllProperty);
                    break;

                case "AvailableToAll":
                    BusinessRules.CheckRules(allowEditToAllProperty);
                    break;

                case "Billable":
                    BusinessRules.CheckRules(mainContactProperty);
                    break;

                // The time approver, alternate approver and their two delegates form a group of
                // four. Changing any one re-checks the other three. For example, setting
                // DelegateTimeApproverId re-checks TimeApproverID, AltTimeApproverID and
                // DelegateAltTimeApproverId.
                case "TimeApproverID":
                    BusinessRules.CheckRules(altTimeApproverIDProperty);
                    BusinessRules.CheckRules(delegateAltTimeApproverIdProperty);
                    BusinessRules.CheckRules(delegateTimeApproverIdProperty);
                    break;

                case "AltTimeApproverID":
                    BusinessRules.CheckRules(timeApproverIDProperty);
                    BusinessRules.CheckRules(delegateAltTimeApproverIdProperty);
                    BusinessRules.CheckRules(delegateTimeApproverIdProperty);
                    break;

                case "DelegateTimeApproverId":
                    BusinessRules.CheckRules(timeApproverIDProperty);
                    BusinessRules.CheckRules(altTimeApproverIDProperty);
                    BusinessRules.CheckRules(delegateAltTimeApproverIdProperty);
                    break;

                case "DelegateAltTimeApproverId":
                    BusinessRules.CheckRules(timeApproverIDProperty);
                    BusinessRules.CheckRules(altTimeApproverIDProperty);
                    BusinessRules.CheckRules(delegateTimeApproverIdProperty);
                    break;

                // This is the expense-side copy of the approver group. The alternate expense
                // approver is matched by the name "AltExpenseApprover", without an Id suffix, and
                // checked through altExpenseApproverProperty.
                case "ExpenseApproverId":
                    BusinessRules.CheckRules(altExpenseApproverProperty);
                    BusinessRules.CheckRules(delegateAltExpenseApproverIdProperty);
                    BusinessRules.CheckRules(delegateExpenseApproverIdProperty);
                    break;

                case "AltExpenseApprover":
                    BusinessRules.CheckRules(expenseApproverIdProperty);
                    BusinessRules.CheckRules(delegateAltExpenseApproverIdProperty);
                    BusinessRules.CheckRules(delegateExpenseApproverIdProperty);
                    break;

                case "DelegateExpenseApproverId":
                    BusinessRules.CheckRules(expenseApproverIdProperty);
                    BusinessRules.CheckRules(altExpenseApproverProperty);
                    BusinessRules.CheckRules(delegateAltExpenseApproverIdProperty);
                    break;

                case "DelegateAltExpenseApproverId":
                    BusinessRules.CheckRules(expenseApproverIdProperty);
                    BusinessRules.CheckRules(altExpenseApproverProperty);
                    BusinessRules.CheckRules(delegateExpenseApproverIdProperty);
                    break;

                // UseTwoLevelApproval, UseTwoLevelOnContractOverage, UseTwoLevelOnWOffs and
                // SecondLevelApprover each re-check the others in this cluster.
                case "UseTwoLevelApproval":
                    BusinessRules.CheckRules(useTwoLevelOnContractOverageProperty);
                    BusinessRules.CheckRules(secondLevelApproverProperty);
                    BusinessRules.CheckRules(useTwoLevelOnWOffsProperty);
                    break;

                case "UseTwoLevelOnContractOverage":
                    BusinessRules.CheckRules(useTwoLevelApprovalProperty);
                    BusinessRules.CheckRules(secondLevelApproverProperty);
                    BusinessRules.CheckRules(useTwoLevelOnWOffsProperty);

                    // These properties operate on a negation of the values. i.e. useTwoLevelOnContractOverage == true eqv to ContractAmount = 0.0.
                    // The objects that implement the IValidate for this defined as an engagement entity have to validate this implication.
                    BusinessRules.CheckRules(contractAmountProperty);
                    break;

                // This re-checks the same three cluster members as the other two-level flags, only
                // in a different order.
                case "UseTwoLevelOnWOffs":
                    BusinessRules.CheckRules(secondLevelApproverProperty);
                    BusinessRules.CheckRules(useTwoLevelOnContractOverageProperty);
                    BusinessRules.CheckRules(useTwoLevelApprovalProperty);
                    break;

                // SecondLevelApprover reaches one step further than the other cluster members,
                // re-checking BillingManagerId as well.
                case "SecondLevelApprover":
                    BusinessRules.CheckRules(useTwoLevelOnWOffsProperty);
                    BusinessRules.CheckRules(useTwoLevelApprovalProperty);
                    BusinessRules.CheckRules(useTwoLevelOnContractOverageProperty);
                    BusinessRules.CheckRules(billingManagerIdProperty);
                    break;

                // This link is one-way. BillingManagerId re-checks only SecondLevelApprover, not
                // the two-level flags.
                case "BillingManagerId":
                    BusinessRules.CheckRules(secondLevelApproverProperty);
                    break;

                // RROn is a hub: it re-checks TotRev, Lm and Rraf. Each of those re-checks only
                // RROn, so changing TotRev does not re-validate Lm or Rraf.
                case "RROn":
                    BusinessRules.CheckRules(totRevProperty);
                    BusinessRules.CheckRules(lmProperty);
                    BusinessRules.CheckRules(rrafProperty);
                    break;

                case "TotRev":
                    BusinessRules.CheckRules(rROnProperty);
                    break;

                case "Lm":
                    BusinessRules.CheckRules(rROnProperty);
                    break;

                case "Rraf":
                    BusinessRules.CheckRules(rROnProperty);
                    break;

                // RRChg, CrGLTime and DrGLTime form a triad in which each member re-checks the
                // other two.
                case "RRChg":
                    BusinessRules.CheckRules(crGLTimeProperty);
                    BusinessRules.CheckRules(drGLTimeProperty);
                    break;

                case "CrGLTime":
                    BusinessRules.CheckRules(rRChgProperty);
                    BusinessRules.CheckRules(drGLTimeProperty);
                    break;

                case "DrGLTime":
                    BusinessRules.CheckRules(rRChgProperty);
                    BusinessRules.CheckRules(crGLTimeProperty);
                    break;

                // The case label is "OverTime", while the rule property re-checked in the next
                // case is overtimeProperty. Each label must match the registered name exactly.
                case "OverTime":
                    BusinessRules.CheckRules(overtimePercentageProperty);
                    break;

                case "OvertimePercentage":
                    BusinessRules.CheckRules(overtimeProperty);
                    break;

                // This closes the loop with the UseTwoLevelOnContractOverage case, which re-checks
                // contractAmountProperty. Editing either side re-validates the other.
                case "ContractAmount":
                    BusinessRules.CheckRules(useTwoLevelOnContractOverageProperty);
                    break;

                // InvoiceComments and FedAudit re-check each other.
                case "InvoiceComments":
                    BusinessRules.CheckRules(fedAuditProperty);
                    break;

                case "FedAudit":
                    BusinessRules.CheckRules(invoiceCommentsProperty);
                    break;

                // From here to the end, each limit setting comes as a triad: the limit value plus
                // its reject and warn settings. Changing any one re-checks the other two. For
                // example, setting WarnAllItemsAmount re-checks AllItemsAmountLimit and
                // RejectAllItemsAmount.
                case "AllItemsAmountLimit":
                    BusinessRules.CheckRules(rejectAllItemsAmountProperty);
                    BusinessRules.CheckRules(warnAllItemsAmountProperty);
                    break;

                case "RejectAllItemsAmount":
                    BusinessRules.CheckRules(allItemsAmountLimitProperty);
                    BusinessRules.CheckRules(warnAllItemsAmountProperty);
                    break;

                case "WarnAllItemsAmount":
                    BusinessRules.CheckRules(allItemsAmountLimitProperty);
                    BusinessRules.CheckRules(rejectAllItemsAmountProperty);
                    break;

                // The time-amount triad repeats the pattern. Changing RejectTimeAmount re-checks
                // TimeAmountLimit and WarnTimeAmount.
                case "TimeAmountLimit":
                    BusinessRules.CheckRules(rejectTimeAmountProperty);
                    BusinessRules.CheckRules(warnTimeAmountProperty);
                    break;

                case "RejectTimeAmount":
                    BusinessRules.CheckRules(timeAmountLimitProperty);
                    BusinessRules.CheckRules(warnTimeAmountProperty);
                    break;

                case "WarnTimeAmount":
                    BusinessRules.CheckRules(timeAmountLimitProperty);
                    BusinessRules.CheckRules(rejectTimeAmountProperty);
                    break;

                // This triad covers request time amounts and is kept separate from the plain
                // time-amount triad above.
                case "RequestTimeAmountLimit":
                    BusinessRules.CheckRules(rejectRequestTimeAmountProperty);
                    BusinessRules.CheckRules(warnRequestTimeAmountProperty);
                    break;

                case "RejectRequestTimeAmount":
                    BusinessRules.CheckRules(requestTimeAmountLimitProperty);
                    BusinessRules.CheckRules(warnRequestTimeAmountProperty);
                    break;

                case "WarnRequestTimeAmount":
                    BusinessRules.CheckRules(requestTimeAmountLimitProperty);
                    BusinessRules.CheckRules(rejectRequestTimeAmountProperty);
                    break;

                // The product-amount triad has the same limit, reject and warn structure.
                case "ProductAmountLimit":
                    BusinessRules.CheckRules(rejectProductAmountProperty);
                    BusinessRules.CheckRules(warnProductAmountProperty);
                    break;

                case "RejectProductAmount":
                    BusinessRules.CheckRules(productAmountLimitProperty);
                    BusinessRules.CheckRules(warnProductAmountProperty);
                    break;

                case "WarnProductAmount":
                    BusinessRules.CheckRules(productAmountLimitProperty);
                    BusinessRules.CheckRules(rejectProductAmountProperty);
                    break;

                // The expense-amount triad has the same structure.
                case "ExpenseAmountLimit":
                    BusinessRules.CheckRules(rejectExpenseAmountProperty);
                    BusinessRules.CheckRules(warnExpenseAmountProperty);
                    break;

                case "RejectExpenseAmount":
                    BusinessRules.CheckRules(expenseAmountLimitProperty);
                    BusinessRules.CheckRules(warnExpenseAmountProperty);
                    break;

                case "WarnExpenseAmount":
                    BusinessRules.CheckRules(expenseAmountLimitProperty);
                    BusinessRules.CheckRules(rejectExpenseAmountProperty);
                    break;

                // The fixed-fee triad has the same structure.
                case "FixedFeeAmountLimit":
                    BusinessRules.CheckRules(rejectFixedFeeAmountProperty);
                    BusinessRules.CheckRules(warnFixedFeeAmountProperty);
                    break;

                case "RejectFixedFeeAmount":
                    BusinessRules.CheckRules(fixedFeeAmountLimitProperty);
                    BusinessRules.CheckRules(warnFixedFeeAmountProperty);
                    break;

                case "WarnFixedFeeAmount":
                    BusinessRules.CheckRules(fixedFeeAmountLimitProperty);
                    BusinessRules.CheckRules(rejectFixedFeeAmountProperty);
                    break;

                // The additional-items triad has the same structure.
                case "AdditionalItemsAmountLimit":
                    BusinessRules.CheckRules(rejectAdditionalItemsAmountProperty);
                    BusinessRules.CheckRules(warnAdditionalItemsAmountProperty);
                    break;

                case "RejectAdditionalItemsAmount":
                    BusinessRules.CheckRules(additionalItemsAmountLimitProperty);
                    BusinessRules.CheckRules(warnAdditionalItemsAmountProperty);
                    break;

                case "WarnAdditionalItemsAmount":
                    BusinessRules.CheckRules(additionalItemsAmountLimitProperty);
                    BusinessRules.CheckRules(rejectAdditionalItemsAmountProperty);
                    break;

                // The limits switch from amounts to quantities here. The product-quantity triad
                // still re-checks the other two members on each change.
                case "ProductQuantityLimit":
                    BusinessRules.CheckRules(rejectProductQuantityProperty);
                    BusinessRules.CheckRules(warnProductQuantityProperty);
                    break;

                case "RejectProductQuantity":
                    BusinessRules.CheckRules(productQuantityLimitProperty);
                    BusinessRules.CheckRules(warnProductQuantityProperty);
                    break;

                case "WarnProductQuantity":
                    BusinessRules.CheckRules(productQuantityLimitProperty);
                    BusinessRules.CheckRules(rejectProductQuantityProperty);
                    break;

                // The expense-quantity triad follows the same pattern.
                case "ExpenseQuantityLimit":
                    BusinessRules.CheckRules(rejectExpenseQuantityProperty);
                    BusinessRules.CheckRules(warnExpenseQuantityProperty);
                    break;

                case "RejectExpenseQuantity":
                    BusinessRules.CheckRules(expenseQuantityLimitProperty);
                    BusinessRules.CheckRules(warnExpenseQuantityProperty);
                    break;

                case "WarnExpenseQuantity":
                    BusinessRules.CheckRules(expenseQuantityLimitProperty);
                    BusinessRules.CheckRules(rejectExpenseQuantityProperty);
                    break;

                // The time-effort triad follows the same pattern. For example, changing
                // TimeEffortLimit re-checks RejectTimeEffort and WarnTimeEffort.
                case "TimeEffortLimit":
                    BusinessRules.CheckRules(rejectTimeEffortProperty);
                    BusinessRules.CheckRules(warnTimeEffortProperty);
                    break;

                case "RejectTimeEffort":
                    BusinessRules.CheckRules(timeEffortLimitProperty);
                    BusinessRules.CheckRules(warnTimeEffortProperty);
                    break;

                case "WarnTimeEffort":
                    BusinessRules.CheckRules(timeEffortLimitProperty);
                    BusinessRules.CheckRules(rejectTimeEffortProperty);
                    break;

                // The request time-effort triad is the last group. Adding a new limit family needs
                // all three cases to keep the links symmetric.
                case "RequestTimeEffortLimit":
                    BusinessRules.CheckRules(rejectRequestTimeEffortProperty);
                    BusinessRules.CheckRules(warnRequestTimeEffortProperty);
                    break;

                case "RejectRequestTimeEffort":
                    BusinessRules.CheckRules(requestTimeEffortLimitProperty);
                    BusinessRules.CheckRules(warnRequestTimeEffortProperty);
                    break;

                case "WarnRequestTimeEffort":
                    BusinessRules.CheckRules(requestTimeEffortLimitProperty);
                    BusinessRules.CheckRules(rejectRequestTimeEffortProperty);
                    break;
            }
        }
    }
}
