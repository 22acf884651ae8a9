/*
 * Builds the validation rule set for EngagementEntity. It first keeps the inherited rules, then
 * makes one BusinessRulesLoaderCommand call, keyed by a list of codes and the entity name, to
 * fetch page-content text and metadata together. AddRules first registers rules described by that
 * metadata, then a fixed set of hand-written rules whose messages draw on the fetched page content
 * and on captions from GetDescriptionCommand. Each half depends on its own part of the command
 * result: no metadata means no metadata rules, and no page content means no hand-written rules.
 * Many rule types are attached to several related properties, so the same check runs when any one
 * of them changes.
 */
using Csla.Core;
using Csla.Rules;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.Shared.CommandObjects;
using System;
using Albezo.CommonServices;
using Albezo.CommonServices.MetaDataV2;


namespace Albezo.BusinessServices.Engagement
{
    public partial class EngagementEntity : CPBusinessBase<EngagementEntity>, IChangeTracking, IPropertyTracking, IMetadata
    {
        /// <summary>
        /// CSLA calls this to register rules. The work is split so that the loaded page content and
        /// metadata can be handed to AddRules as plain arguments.
        /// </summary>
        protected override void AddBusinessRules()
        {
            // Runs the inherited registration first, so the rules added below join the base
            // class's rules rather than replacing them.
            base.AddBusinessRules();

            // Collects the page-content keys the rules below need, so a single command fetches
            // them all. AddRules looks up several of these same keys through
            // pc.GetPageContentValue; a key used there but left out of this list would not be part
            // of the fetched set.
            MobileList<string> nList = new MobileList<string>();
            nList.Add("99999");
            nList.Add("99998");
            nList.Add("91686");
            nList.Add("75000");
            nList.Add("91928");
            nList.Add("90879");
            nList.Add("62282");
            nList.Add("93392");
            nList.Add("93390");
            nList.Add("90898");
            nList.Add("90912");
            nList.Add("71842");
            nList.Add("71843");
            nList.Add("71844");
            nList.Add("71845");
            nList.Add("71846");
            nList.Add("71847");
            nList.Add("71848");
            nList.Add("71849");
            nList.Add("71850");
            nList.Add("71851");
            nList.Add("71852");
            nList.Add("56548");
            // One call returns both the page content for these keys and the metadata for the
            // "EngagementEntity" name. Each rule below can then read from memory instead of making
            // its own lookup.
            var command = BusinessRulesLoaderCommand.Execute(nList, "EngagementEntity");
            // Either part of the result may be null, and AddRules checks each part on its own.
            AddRules(command.PageContent, command.MetaData);
        }

        /// <summary>
        /// Adds rules in two stages from the loaded data. Metadata rules go first, then the
        /// hand-written rules. The hand-written stage is skipped entirely when pc is null, even if
        /// metadata was present, so a failed page-content load leaves only the inherited and
        /// metadata rules in force.
        /// </summary>
        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            // With null metadata, no metadata rules are added, but the hand-written rules below
            // are still registered if page content exists.
            if (metaData != null)
            {
                // The metadata list gets both the rule collection and the FieldManager, so it can
                // register rules against the entity's fields itself.
                metaData.AddMetaDataRules(this.BusinessRules, this.FieldManager);
            }
            // Every rule from here to the end of the method needs pc to be non-null, because
            // several of them read their message text from it.
            if (pc != null)
            {
                // Makes the engagement id required. The configured singular caption for Engagement
                // is passed in, rather than a fixed word, so the message follows whatever the
                // caption service returns.
                BusinessRules.AddRule(new GuidRequiredRule(engagementIdProperty, GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Engagement").Description, "60055", -9));
                // A null property makes this an object-level rule in CSLA. It is not tied to one
                // field and is evaluated when the whole object is checked.
                BusinessRules.AddRule(new ValidateTaxOnRule(null, "", GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description, -9));
                // The same rule type is attached to both the engagement id and the associated
                // engagement, so changing either one re-runs the check.
                BusinessRules.AddRule(new ValidateAssociateEngagementRule(engagementIdProperty, "", GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Engagement").Description, -9));
                BusinessRules.AddRule(new ValidateAssociateEngagementRule(associatedEngagementProperty, "", GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Engagement").Description, -9));
                // Registered on both the available-to-all and allow-edit-to-all flags, so the
                // access check re-runs when either flag changes.
                BusinessRules.AddRule(new ValidateEngagementAccessRule(availableToAllProperty, GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Resource").Description, GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Engagement").Description, -9));
                BusinessRules.AddRule(new ValidateEngagementAccessRule(allowEditToAllProperty, GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Resource").Description, GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Engagement").Description, -9));
                // Registered on the customer id and the work-performed-for property, so the check
                // re-runs when either side changes.
                BusinessRules.AddRule(new ValidateWorkPerformedRule(customerIdProperty, "", GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Customer").Description, -9));
                BusinessRules.AddRule(new ValidateWorkPerformedRule(workPerformedForProperty, "", GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Customer").Description, -9));
                // One rule type covers both the effective date and the contract end date, so
                // editing either date re-runs the check.
                BusinessRules.AddRule(new ValidateDateRule(effectiveDateProperty, "", "", -9));
                BusinessRules.AddRule(new ValidateDateRule(contractEndDateProperty, "", "", -9));
                BusinessRules.AddRule(new ValidateBillableRule(billableProperty, "", "", -9));
                BusinessRules.AddRule(new ValidateBillableRule(mainContactProperty, "", "", -9));
                BusinessRules.AddRule(new ValidateContractAmountRule(contractAmountProperty, "", "", -9));
                BusinessRules.AddRule(new ValidateInvoiceMaxRule(maximumAmountProperty, "", GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description, -9));
                BusinessRules.AddRule(new ValidateInvoiceMaxRule(invoiceMaximumProperty, "", GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description, -9));
                BusinessRules.AddRule(new ValidateExpencePercentRule(expenseBillingPercentageProperty, "", "", -9));
                BusinessRules.AddRule(new ValidateTimeApproverRule(timeApproverIDProperty, "", "", -9));
                BusinessRules.AddRule(new ValidateTimeApproverRule(altTimeApproverIDProperty, "", "", -9));
                BusinessRules.AddRule(new ValidateTimeApproverRule(delegateTimeApproverIdProperty, "", "", -9));
                BusinessRules.AddRule(new ValidateTimeApproverRule(delegateAltTimeApproverIdProperty, "", "", -9));
                BusinessRules.AddRule(new ValidateExpenseApproverRule(expenseApproverIdProperty, "", "", -9));
                BusinessRules.AddRule(new ValidateExpenseApproverRule(altExpenseApproverProperty, "", "", -9));
                BusinessRules.AddRule(new ValidateExpenseApproverRule(delegateExpenseApproverIdProperty, "", "", -9));
                BusinessRules.AddRule(new ValidateExpenseApproverRule(delegateAltExpenseApproverIdProperty, "", "", -9));
                // The same second-level approver rule is attached to all three two-level approval
                // flags and to the approver itself. Turning on any flag, or changing the approver,
                // re-runs it.
                BusinessRules.AddRule(new ValidateSecondLevelApproverRule(useTwoLevelApprovalProperty, "", "", -9));
                BusinessRules.AddRule(new ValidateSecondLevelApproverRule(useTwoLevelOnContractOverageProperty, "", "", -9));
                BusinessRules.AddRule(new ValidateSecondLevelApproverRule(useTwoLevelOnWOffsProperty, "", "", -9));
                BusinessRules.AddRule(new ValidateSecondLevelApproverRule(secondLevelApproverProperty, "", "", -9));
                // The second-level approver property also carries this separate rule, which is
                // shared with the billing manager. Changing either one triggers it.
                BusinessRules.AddRule(new ValidateSecondLevelApproverWithManagerRule(secondLevelApproverProperty, "", "", -9));
                BusinessRules.AddRule(new ValidateSecondLevelApproverWithManagerRule(billingManagerIdProperty, "", "", -9));
                BusinessRules.AddRule(new ValidateFedAuditRule(invoiceCommentsProperty, "", GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description, -9));
                BusinessRules.AddRule(new ValidateFedAuditRule(fedAuditProperty, "", GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description, -9));
                // The only rule attached to the deleted property here. It receives both the
                // Invoice and the Engagement singular captions.
                BusinessRules.AddRule(new ValidateDeleteRule(deletedProperty, GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description, GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Engagement").Description, -9));
                // The revenue rules below each pair rROnProperty with a second property. Toggling
                // that flag re-runs the total revenue, LM and RRAF checks together.
                BusinessRules.AddRule(new ValidateTotRevRule(rROnProperty, "", "", -9));
                BusinessRules.AddRule(new ValidateTotRevRule(totRevProperty, "", "", -9));
                BusinessRules.AddRule(new ValidateLMRule(rROnProperty, "", "", -9));
                BusinessRules.AddRule(new ValidateLMRule(lmProperty, "", "", -9));
                BusinessRules.AddRule(new ValidateRRAFRule(rROnProperty, "", "", -9));
                BusinessRules.AddRule(new ValidateRRAFRule(rrafProperty, "", "", -9));
                BusinessRules.AddRule(new ValidateExpenseExcceedRule(expenseMinimumProperty, "", "", -9));
                BusinessRules.AddRule(new ValidateOTPercentRule(overtimeProperty, "", "", -9));
                BusinessRules.AddRule(new ValidateOTPercentRule(overtimePercentageProperty, "", "", -9));
                // Each special-character rule takes its field label from page content under a key
                // that was requested in the list built earlier. For the name and invoice comment
                // fields, a configured caption is also passed to GetPageContentValue. The same
                // "96211" code is passed to every rule in this group.
                BusinessRules.AddRule(new ValidateSpecialCharRule(nameProperty, pc.GetPageContentValue("91686", GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Engagement").Description), "96211", -1));
                BusinessRules.AddRule(new ValidateSpecialCharRule(alternateNameProperty, pc.GetPageContentValue("91928"), "96211", -1));
                BusinessRules.AddRule(new ValidateSpecialCharRule(descriptionProperty, pc.GetPageContentValue("75000"), "96211", -1));
                BusinessRules.AddRule(new ValidateSpecialCharRule(contractNumberProperty, pc.GetPageContentValue("90879"), "96211", -1));
                BusinessRules.AddRule(new ValidateSpecialCharRule(otherBillingInformationProperty, pc.GetPageContentValue("62282"), "96211", -1));
                BusinessRules.AddRule(new ValidateSpecialCharRule(invoiceCommentsProperty, pc.GetPageContentValue("93392", GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description), "96211", -1));
                BusinessRules.AddRule(new ValidateSpecialCharRule(UpdatesProperty, pc.GetPageContentValue("93390"), "96211", -1));
                // The split billing value and the split billing percentage total are checked by
                // separate rules, each on its own property.
                BusinessRules.AddRule(new ValidateSplitBillingValue(splitBillingProperty, "", "", -879));
                BusinessRules.AddRule(new ValidateSplitBillingsPercentageTotalRule(SplitBillingRuleProperty, "", "", -1));
                // Another object-level rule. It uses the plural Engagement caption, where most
                // rules here use the singular one.
                BusinessRules.AddRule(new ValidateUseBODailyConversionRule(null, "", GetDescriptionCommand.GetCaptionDescription("PluralTitle", "Engagement").Description, -1));
                // Both captions are lowercased before being passed, unlike every other caption in
                // this method.
                BusinessRules.AddRule(new ValidateGroupByProjectResourceAndRateRule(null, GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Resource").Description.ToLower(), GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Engagement").Description.ToLower(), -1));
                // The contract overage rule sits on both the two-level overage flag and the
                // contract amount, so changing either re-runs it.
                BusinessRules.AddRule(new ValidateContractAmountOverageRule(useTwoLevelOnContractOverageProperty, "", "", -9));
                BusinessRules.AddRule(new ValidateContractAmountOverageRule(contractAmountProperty, "", "", -9));
                // Object-level, like the other rules given a null property. It is evaluated for
                // the entity as a whole.
                BusinessRules.AddRule(new ValidateUpdatesFoFedAudit(null, "", GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Engagement").Description, -9));
                BusinessRules.AddRule(new ValidateEngagementStatus(engagementStatusProperty, "", GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Engagement").Description, -884));
                // Engagement Validations for Audit Limits Feature
                BusinessRules.AddRule(new ValidateDecimalValueRule(allItemsAmountLimitProperty, pc.GetPageContentValue("71852"), decimal.Zero, 999999999999999999999.99m, -856));
                BusinessRules.AddRule(new ValidateDecimalValueRule(timeAmountLimitProperty, pc.GetPageContentValue("71842"), decimal.Zero, 999999999999999999999.99m, -857));
                BusinessRules.AddRule(new ValidateDecimalValueRule(timeEffortLimitProperty, pc.GetPageContentValue("71843"), decimal.Zero, 999999999.999m, -858));
                BusinessRules.AddRule(new ValidateDecimalValueRule(requestTimeAmountLimitProperty, pc.GetPageContentValue("71844"), decimal.Zero, 999999999999999999999.99m, -859));
                BusinessRules.AddRule(new ValidateDecimalValueRule(requestTimeEffortLimitProperty, pc.GetPageContentValue("71845"), decimal.Zero, 999999999.999m, -860));
                // The product limit labels are read from page content together with the plural
                // Product caption, and so is the product quantity label below.
                BusinessRules.AddRule(new ValidateDecimalValueRule(productAmountLimitProperty, pc.GetPageContentValue("71846",GetDescriptionCommand.GetCaptionDescription("PluralTitle", "Product").Description), decimal.Zero, 999999999999999999999.99m, -861));
                BusinessRules.AddRule(new ValidateDecimalValueRule(productQuantityLimitProperty, pc.GetPageContentValue("71847",GetDescriptionCommand.GetCaptionDescription("PluralTitle", "Product").Description), decimal.Zero, 9999999999.99m, -862));
                BusinessRules.AddRule(new ValidateDecimalValueRule(expenseAmountLimitProperty, pc.GetPageContentValue("71848"), decimal.Zero, 999999999999999999999.99m, -863));
                BusinessRules.AddRule(new ValidateDecimalValueRule(expenseQuantityLimitProperty, pc.GetPageContentValue("71849"), decimal.Zero, 9999999999.99m, -864));
                BusinessRules.AddRule(new ValidateDecimalValueRule(fixedFeeAmountLimitProperty, pc.GetPageContentValue("71850"), decimal.Zero, 999999999999999999999.99m, -865));
                BusinessRules.AddRule(new ValidateDecimalValueRule(additionalItemsAmountLimitProperty, pc.GetPageContentValue("71851"), decimal.Zero, 999999999999999999999.99m, -866));

                // Each audit limit kind gets one rule type attached to three properties: the
                // limit, its reject setting and its warn setting. The same trailing code is used
                // for all three, so the check re-runs when any member of the trio changes.
                BusinessRules.AddRule(new ValidateAllItemsAmountLimit(allItemsAmountLimitProperty, "", "", -867));
                BusinessRules.AddRule(new ValidateAllItemsAmountLimit(rejectAllItemsAmountProperty, "", "", -867));
                BusinessRules.AddRule(new ValidateAllItemsAmountLimit(warnAllItemsAmountProperty, "", "", -867));
                // Same limit/reject/warn pattern as above, for the time amount.
                BusinessRules.AddRule(new ValidateTimeAmountLimit(timeAmountLimitProperty, "", "", -868));
                BusinessRules.AddRule(new ValidateTimeAmountLimit(rejectTimeAmountProperty, "", "", -868));
                BusinessRules.AddRule(new ValidateTimeAmountLimit(warnTimeAmountProperty, "", "", -868));
                BusinessRules.AddRule(new ValidateRequestTimeAmountLimit(requestTimeAmountLimitProperty, "", "", -870));
                BusinessRules.AddRule(new ValidateRequestTimeAmountLimit(rejectRequestTimeAmountProperty, "", "", -870));
                BusinessRules.AddRule(new ValidateRequestTimeAmountLimit(warnRequestTimeAmountProperty, "", "", -870));
                // Same pattern for the product amount. Its own code is passed to all three
                // registrations.
                BusinessRules.AddRule(new ValidateProductAmountLimit(productAmountLimitProperty, "", "", -872));
                BusinessRules.AddRule(new ValidateProductAmountLimit(rejectProductAmountProperty, "", "", -872));
                BusinessRules.AddRule(new ValidateProductAmountLimit(warnProductAmountProperty, "", "", -872));
                BusinessRules.AddRule(new ValidateExpenseAmountLimit(expenseAmountLimitProperty, "", "", -874));
                BusinessRules.AddRule(new ValidateExpenseAmountLimit(rejectExpenseAmountProperty, "", "", -874));
                BusinessRules.AddRule(new ValidateExpenseAmountLimit(warnExpenseAmountProperty, "", "", -874));
                // Same pattern for the fixed fee amount.
                BusinessRules.AddRule(new ValidateFixedFeeAmountLimit(fixedFeeAmountLimitProperty, "", "", -876));
                BusinessRules.AddRule(new ValidateFixedFeeAmountLimit(rejectFixedFeeAmountProperty, "", "", -876));
                BusinessRules.AddRule(new ValidateFixedFeeAmountLimit(warnFixedFeeAmountProperty, "", "", -876));
                BusinessRules.AddRule(new ValidateAdditionalItemsAmountLimit(additionalItemsAmountLimitProperty, "", "", -877));
                BusinessRules.AddRule(new ValidateAdditionalItemsAmountLimit(rejectAdditionalItemsAmountProperty, "", "", -877));
                BusinessRules.AddRule(new ValidateAdditionalItemsAmountLimit(warnAdditionalItemsAmountProperty, "", "", -877));
                // The quantity and effort trios follow the same layout as the amount trios. Only
                // the properties and the code passed in differ.
                BusinessRules.AddRule(new ValidateProductQuantityLimit(productQuantityLimitProperty, "", "", -873));
                BusinessRules.AddRule(new ValidateProductQuantityLimit(rejectProductQuantityProperty, "", "", -873));
                BusinessRules.AddRule(new ValidateProductQuantityLimit(warnProductQuantityProperty, "", "", -873));
                BusinessRules.AddRule(new ValidateExpenseQuantityLimit(expenseQuantityLimitProperty, "", "", -875));
                BusinessRules.AddRule(new ValidateExpenseQuantityLimit(rejectExpenseQuantityProperty, "", "", -875));
                BusinessRules.AddRule(new ValidateExpenseQuantityLimit(warnExpenseQuantityProperty, "", "", -875));
                // Same pattern for the time effort limit.
                BusinessRules.AddRule(new ValidateTimeEffortLimit(timeEffortLimitProperty, "", "", -869));
                BusinessRules.AddRule(new ValidateTimeEffortLimit(rejectTimeEffortProperty, "", "", -869));
                BusinessRules.AddRule(new ValidateTimeEffortLimit(warnTimeEffortProperty, "", "", -869));
                // The last limit trio, for the request time effort limit.
                BusinessRules.AddRule(new ValidateRequestTimeEffortLimit(requestTimeEffortLimitProperty, "", "", -871));
                BusinessRules.AddRule(new ValidateRequestTimeEffortLimit(rejectRequestTimeEffortProperty, "", "", -871));
                BusinessRules.AddRule(new ValidateRequestTimeEffortLimit(warnRequestTimeEffortProperty, "", "", -871));
                // Both rules are built with no arguments. Any property or message they use is
                // chosen inside their own classes, not here.
                BusinessRules.AddRule(new ValidateChangeRequestType());
                BusinessRules.AddRule(new ValidateDuplicateRequestType());
            }
        }
    }
}
