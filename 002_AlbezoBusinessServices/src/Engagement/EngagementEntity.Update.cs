/*
 * Saves the edits made to an engagement that already exists in the database. It stamps the current
 * user as the updater, opens one SQL connection and starts one local transaction, and writes the
 * engagement row through a stored procedure that takes every field as a named parameter. In the
 * same transaction it then saves the split billing rules, then the CSLA child objects, and, when
 * split percentages changed, the pre-invoiced tables. A scan of the split billing rules' pending
 * edit state, made before anything is written, decides whether that last step runs. The
 * transaction commits only after every step succeeds, and demand changes are published only after
 * the commit.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Security.Principal;
using System.Xml.XPath;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using MoreLinq;

namespace Albezo.BusinessServices.Engagement
{
    public partial class EngagementEntity : CPBusinessBase<EngagementEntity>, IChangeTracking, IPropertyTracking, IMetadata
    {
        /// <summary>
        /// CSLA data portal update for an engagement that already exists. The order is fixed:
        /// updater stamp, fee-change check, main row write, trace history, split billing rules,
        /// children, pre-invoiced tables, commit, then demand publication. Every step that is given
        /// trans joins one database transaction, so those writes commit or roll back together. The
        /// updater stamp reads the LoggedInUser entry of the global context as a GUID string and
        /// runs before the connection opens. If that entry is missing or is not a GUID, the method
        /// throws before anything is written.
        /// </summary>
        protected override void DataPortal_Update()
        {
            // Emptied before anything is written, so the collection starts empty for this call and
            // holds no entries left from an earlier save of the same object.
            this.DemandChanges.Clear();
            // make sure someone is updating this record
            LoadProperty(updatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            // Declared outside the using statement, which assigns it. The using block disposes the
            // connection on every exit path, normal or exceptional, and disposing also closes it.
            SqlConnection conn;
            // The same SqlDatabase instance creates the connection and builds every parameter
            // below.
            SqlDatabase db = CPUtilities.CreateDatabase();

            // CreateConnection is typed as DbConnection. The cast holds because a SqlDatabase
            // creates SqlConnection objects.
            using (conn = (SqlConnection)db.CreateConnection())
            {
                // CreateConnection returns an unopened connection, and BeginTransaction needs an
                // open one.
                conn.Open();
                // The single local transaction that every write below shares. Commit ends it on
                // success, and the catch block rolls it back on failure.
                DbTransaction trans = conn.BeginTransaction();

                try
                {
                    // Becomes true when a split billing rule with a positive Percentage is being
                    // added, removed or edited. It decides whether UpdatePreInvoicedTables runs
                    // after the children are saved.
                    bool doChangeFees = false;

                    // The scan reads each rule's pending new, deleted and dirty flags, so it runs
                    // before SaveSplitBillingRules and UpdateChildren act on the rules. When the
                    // collection is not dirty, the loop is skipped and doChangeFees stays false.
                    if (SplitBillingRule.IsDirty)
                    {
                        foreach (SplitBillingRuleEntity rule in SplitBillingRule)
                        {
                            // An added or removed rule counts only when its Percentage is above
                            // zero. Example: rules {existing untouched 50, new 0, deleted 25}. The
                            // untouched rule reaches neither branch, the new one fails the test at
                            // 0, and the deleted one at 25 sets the flag.
                            if (rule.IsNew || rule.IsDeleted)
                            {
                                if (rule.Percentage > 0)
                                {
                                    doChangeFees = true;
                                }
                            }
                            else if (rule.IsDirty && rule.Percentage > 0)
                            {
                                // An existing rule that was edited counts the same way. A dirty
                                // rule at 0 percent does not set the flag, and neither does a rule
                                // that is not new, deleted or dirty.
                                doChangeFees = true;
                            }

                            // One qualifying rule is enough, so the loop stops at the first hit.
                            // Nothing in the loop sets the flag back to false.
                            if (doChangeFees)
                                break;
                        }
                    }

                    // Builds a command for the daEngagement_Update stored procedure, with each
                    // engagement field as a named input parameter. Each name here must match a
                    // parameter of that procedure. The using disposes the command once it has run.
                    using (DbCommand dbCommand = CPUtilities.GetStoredProcCommand(db, "daEngagement_Update"))
                    {
                        // Setting both the connection and the transaction ties this write to the
                        // rollback in the catch block.
                        dbCommand.Connection = conn;
                        // A SqlCommand run on a connection that has a pending local transaction
                        // must carry that transaction, or ExecuteNonQuery throws
                        // InvalidOperationException.
                        dbCommand.Transaction = trans;

                        // Properties read through .DBValue are wrapper types, and the parameter
                        // gets that member's value. Plain properties are passed exactly as read.
                        // ReadProperty reads the backing field directly, without the authorization
                        // checks that a public getter applies.
                        db.AddInParameter(dbCommand, "@CustomerId", DbType.Guid, ReadProperty(customerIdProperty).DBValue);
                        db.AddInParameter(dbCommand, "@EngagementId", DbType.Guid, ReadProperty(engagementIdProperty));
                        db.AddInParameter(dbCommand, "@Name", DbType.String, ReadProperty(nameProperty));
                        db.AddInParameter(dbCommand, "@Description", DbType.String, ReadProperty(descriptionProperty));
                        db.AddInParameter(dbCommand, "@OpportunityId", DbType.Guid, ReadProperty(opportunityIdProperty).DBValue);
                        db.AddInParameter(dbCommand, "@AlternateName", DbType.String, ReadProperty(alternateNameProperty));
                        db.AddInParameter(dbCommand, "@MainContact", DbType.Guid, ReadProperty(mainContactProperty).DBValue);
                        db.AddInParameter(dbCommand, "@BillingOfficeId", DbType.Guid, ReadProperty(billingOfficeIdProperty).DBValue);
                        db.AddInParameter(dbCommand, "@EngagementStatus", DbType.String, ReadProperty(engagementStatusProperty).DBValue);
                        db.AddInParameter(dbCommand, "@LineOfBusiness", DbType.Guid, ReadProperty(lineOfBusinessProperty).DBValue);
                        db.AddInParameter(dbCommand, "@BillingManagerId", DbType.Guid, ReadProperty(billingManagerIdProperty).DBValue);
                        db.AddInParameter(dbCommand, "@AssociatedWorkgroup", DbType.Guid, ReadProperty(associatedWorkgroupProperty).DBValue);
						db.AddInParameter(dbCommand, "@AssociatedEngagement", DbType.Guid, ReadProperty(associatedEngagementProperty).DBValue);
						db.AddInParameter(dbCommand, "@UseTwoLevelApproval", DbType.Boolean, ReadProperty(useTwoLevelApprovalProperty));
						db.AddInParameter(dbCommand, "@UseTwoLevelOnContractOverage", DbType.Boolean, ReadProperty(useTwoLevelOnContractOverageProperty));
						db.AddInParameter(dbCommand, "@UseTwoLevelOnWOffs", DbType.Boolean, ReadProperty(useTwoLevelOnWOffsProperty));
						db.AddInParameter(dbCommand, "@SecondLevelApprover", DbType.Guid, ReadProperty(secondLevelApproverProperty).DBValue);
                        db.AddInParameter(dbCommand, "@FedAudit", DbType.Boolean, ReadProperty(fedAuditProperty));

                        // For SmartDate fields, an empty date is sent as null and a set date as
                        // its DBValue. The effective, contract end, split change and RRAfter dates
                        // use the same pattern.
                        db.AddInParameter(dbCommand, "@AuditEnabledDate", DbType.DateTime, ReadProperty<SmartDate>(auditEnabledDateProperty).IsEmpty ? null : ReadProperty<SmartDate>(auditEnabledDateProperty).DBValue);

                        db.AddInParameter(dbCommand, "@ContractNumber", DbType.String, ReadProperty(contractNumberProperty));
                        db.AddInParameter(dbCommand, "@EffectiveDate", DbType.DateTime, ReadProperty<SmartDate>(effectiveDateProperty).IsEmpty ? null : ReadProperty<SmartDate>(effectiveDateProperty).DBValue);
                        db.AddInParameter(dbCommand, "@ContractAmount", DbType.Decimal, ReadProperty(contractAmountProperty));
                        db.AddInParameter(dbCommand, "@ContractEndDate", DbType.DateTime, ReadProperty<SmartDate>(contractEndDateProperty).IsEmpty ? null : ReadProperty<SmartDate>(contractEndDateProperty).DBValue);
                        db.AddInParameter(dbCommand, "@ContractType", DbType.Guid, ReadProperty(contractTypeProperty).DBValue);
                        db.AddInParameter(dbCommand, "@BillingCurrency", DbType.String, ReadProperty(billingCurrencyProperty).DBValue);
                        db.AddInParameter(dbCommand, "@Billable", DbType.Boolean, ReadProperty(billableProperty));
						db.AddInParameter(dbCommand, "@EnableBatchInvoice", DbType.Boolean, ReadProperty(enableBatchInvoiceProperty));
                        db.AddInParameter(dbCommand, "@SplitBilling", DbType.Boolean, ReadProperty(splitBillingProperty));
                        // Follows the same empty-date rule as @AuditEnabledDate: null when empty,
                        // DBValue otherwise.
                        db.AddInParameter(dbCommand, "@SplitChangeDate", DbType.DateTime, ReadProperty<SmartDate>(splitChangeDateProperty).IsEmpty ? null : ReadProperty<SmartDate>(splitChangeDateProperty).DBValue);
                        db.AddInParameter(dbCommand, "@MainEngagementId", DbType.Guid, ReadProperty(mainEngagementIdProperty).DBValue);
						db.AddInParameter(dbCommand, "@AllowProjectOveride", DbType.Boolean, ReadProperty(allowProjectOverideProperty));
                        db.AddInParameter(dbCommand, "@AllowPrjMgrBillCont", DbType.Boolean, ReadProperty(allowPrjMgrBillContProperty));
                        db.AddInParameter(dbCommand, "@BillingType", DbType.String, ReadProperty(billingTypeProperty).DBValue);
                        db.AddInParameter(dbCommand, "@ForceFixedFeeSelection", DbType.Boolean, ReadProperty(forceFixedFeeSelectionProperty));
                        db.AddInParameter(dbCommand, "@ExpenseBillingType", DbType.String, ReadProperty(expenseBillingTypeProperty).DBValue);
                        db.AddInParameter(dbCommand, "@ExpenseBillingPercentage", DbType.Decimal, ReadProperty(expenseBillingPercentageProperty));
                        db.AddInParameter(dbCommand, "@MaximumAmount", DbType.Decimal, ReadProperty(maximumAmountProperty));
						db.AddInParameter(dbCommand, "@InvoiceMaximum", DbType.Boolean, ReadProperty(invoiceMaximumProperty));
                        db.AddInParameter(dbCommand, "@TaxOnSum", DbType.Boolean, ReadProperty(TaxOnSumProperty));
                        db.AddInParameter(dbCommand, "@PaymentTerms", DbType.Guid, ReadProperty(paymentTermsProperty).DBValue);
                        db.AddInParameter(dbCommand, "@UseAddress", DbType.Int32, ReadProperty(useAddressProperty));
                        db.AddInParameter(dbCommand, "@Invoiceformatid", DbType.Guid, ReadProperty(invoiceformatidProperty).DBValue);
                        db.AddInParameter(dbCommand, "@LanguagePreference", DbType.String, ReadProperty(languagePreferenceProperty).DBValue);
                        db.AddInParameter(dbCommand, "@RemitToAddress", DbType.Guid, ReadProperty(remitToAddressProperty).DBValue);
                        db.AddInParameter(dbCommand, "@ExpenseGLA", DbType.String, ReadProperty(expenseGLAProperty).DBValue);
                        db.AddInParameter(dbCommand, "@PreventTaxChanges", DbType.Boolean, ReadProperty(preventTaxChangesProperty));
                        db.AddInParameter(dbCommand, "@TimeApproverID", DbType.Guid, ReadProperty(timeApproverIDProperty).DBValue);
                        db.AddInParameter(dbCommand, "@DelegateTimeApproverId", DbType.Guid, ReadProperty(delegateTimeApproverIdProperty).DBValue);
                        db.AddInParameter(dbCommand, "@AltTimeApproverID", DbType.Guid, ReadProperty(altTimeApproverIDProperty).DBValue);
                        db.AddInParameter(dbCommand, "@DelegateAltTimeApproverId", DbType.Guid, ReadProperty(delegateAltTimeApproverIdProperty).DBValue);
                        db.AddInParameter(dbCommand, "@DelegateExpenseApproverId", DbType.Guid, ReadProperty(delegateExpenseApproverIdProperty).DBValue);
                        db.AddInParameter(dbCommand, "@ExpenseApproverId", DbType.Guid, ReadProperty(expenseApproverIdProperty).DBValue);
                        db.AddInParameter(dbCommand, "@AltExpenseApprover", DbType.Guid, ReadProperty(altExpenseApproverProperty).DBValue);
                        db.AddInParameter(dbCommand, "@DelegateAltExpenseApproverId", DbType.Guid, ReadProperty(delegateAltExpenseApproverIdProperty).DBValue);
						db.AddInParameter(dbCommand, "@AvailableToAll", DbType.Boolean, ReadProperty(availableToAllProperty));
                        db.AddInParameter(dbCommand, "@AllowEditToAll", DbType.Boolean, ReadProperty(allowEditToAllProperty));
						db.AddInParameter(dbCommand, "@EnableProjectTimeApproval", DbType.Boolean, ReadProperty(enableProjectTimeApprovalProperty));
						db.AddInParameter(dbCommand, "@Template", DbType.Boolean, ReadProperty(templateProperty));
						db.AddInParameter(dbCommand, "@LCID", DbType.Int16, ReadProperty(lcidProperty));
                        db.AddInParameter(dbCommand, "@HelpDeskId", DbType.Guid, ReadProperty(helpDeskIdProperty).DBValue);
                        db.AddInParameter(dbCommand, "@AllowHDOverride", DbType.Boolean, ReadProperty(allowHDOverrideProperty));
                        db.AddInParameter(dbCommand, "@WorkPerformedFor", DbType.Guid, ReadProperty(workPerformedForProperty).DBValue);
                        db.AddInParameter(dbCommand, "@InvoiceComments", DbType.String, ReadProperty(invoiceCommentsProperty));
                        db.AddInParameter(dbCommand, "@AdditionalContactId", DbType.Guid, ReadProperty(additionalContactIdProperty).DBValue);
                        db.AddInParameter(dbCommand, "@InternalContactId", DbType.Guid, ReadProperty(internalContactIdProperty).DBValue);
                        db.AddInParameter(dbCommand, "@Overtime", DbType.Boolean, ReadProperty(overtimeProperty));
                        db.AddInParameter(dbCommand, "@ShowNetTax", DbType.Boolean, ReadProperty(showNetTaxProperty));
                        db.AddInParameter(dbCommand, "@TimeApprovalDelegated", DbType.Boolean, ReadProperty(timeApprovalDelegatedProperty));
                        db.AddInParameter(dbCommand, "@AltTimeApproverDelegated", DbType.Boolean, ReadProperty(altTimeApproverDelegatedProperty));
                        db.AddInParameter(dbCommand, "@ExpenseApprovalDelegated", DbType.Boolean, ReadProperty(expenseApprovalDelegatedProperty));
                        db.AddInParameter(dbCommand, "@AltExpenseApprovalDelegated", DbType.Boolean, ReadProperty(altExpenseApprovalDelegatedProperty));
                        db.AddInParameter(dbCommand, "@AllLocations", DbType.Boolean, ReadProperty(allLocationsProperty));
                        db.AddInParameter(dbCommand, "@AllWorkCodes", DbType.Boolean, ReadProperty(allWorkCodesProperty));
                        db.AddInParameter(dbCommand, "@RequestTimeCapital", DbType.Boolean, ReadProperty(requestTimeCapitalProperty));
                        db.AddInParameter(dbCommand, "@TaxOnRecordDate", DbType.Boolean, ReadProperty(taxOnRecordDateProperty));
                        db.AddInParameter(dbCommand, "@ShowMainContact", DbType.Boolean, ReadProperty(showMainContactProperty));
                        db.AddInParameter(dbCommand, "@OtherBillingInformation", DbType.String, ReadProperty(otherBillingInformationProperty));
                        // Carries the updater GUID loaded into updatedByProperty at the start of
                        // this method, not a value the caller set.
                        db.AddInParameter(dbCommand, "@UpdatedBy", DbType.Guid, ReadProperty(updatedByProperty).DBValue);
						db.AddInParameter(dbCommand, "@UserDefinedEngagementId", DbType.String, ReadProperty(userDefinedEngagementIdProperty));
						db.AddInParameter(dbCommand, "@UseBODailyConversion", DbType.Boolean, ReadProperty(UseBODailyConversionProperty));
                        // The parameter name and the property name differ here:
                        // GroupByProjectResourceRate against
                        // GroupByProjectResourceAndRateProperty. Renaming either side must keep
                        // this pairing.
                        db.AddInParameter(dbCommand, "@GroupByProjectResourceRate", DbType.Boolean, ReadProperty(GroupByProjectResourceAndRateProperty));
                        db.AddInParameter(dbCommand, "@RemoveAllowExpenseOveride", DbType.Boolean, ReadProperty(removeAllowExpenseOverideProperty));
						db.AddInParameter(dbCommand, "@BillToWorkLocationGroupId", DbType.Guid, ReadProperty(billToWorkLocationGroupIdProperty).DBValue);
						db.AddInParameter(dbCommand, "@BillToWorkLocationId", DbType.Guid, ReadProperty(billToWorkLocationIdProperty).DBValue);
						db.AddInParameter(dbCommand, "@WorkCodeCategoryId", DbType.Guid, ReadProperty(workCodeCategoryIdProperty).DBValue);
						db.AddInParameter(dbCommand, "@WorkCodeId", DbType.Guid, ReadProperty(workCodeIdProperty).DBValue);
						// These b-prefixed flags pass straight through from the entity's
						// properties. This method neither sets nor clears them, so the procedure
						// receives whatever the entity holds at save time.
						db.AddInParameter(dbCommand, "@bUpdateBOs", DbType.Boolean, ReadProperty(updateBOsProperty));
						db.AddInParameter(dbCommand, "@bRemoveAllServicesRates", DbType.Boolean, ReadProperty(removeAllServicesRatesProperty));
						db.AddInParameter(dbCommand, "@bRemoveAllFixedFee", DbType.Boolean, ReadProperty(removeAllFixedFeeProperty));
						db.AddInParameter(dbCommand, "@bRemoveAllProduct", DbType.Boolean, ReadProperty(removeAllProductProperty));
						db.AddInParameter(dbCommand, "@bUncheckAllowOverride", DbType.Boolean, ReadProperty(uncheckAllowOverrideProperty));
						db.AddInParameter(dbCommand, "@bBillableChanged", DbType.Boolean, ReadProperty(billableChangedProperty));
						// Like the flags above it, this is read as-is. It is not derived from the
						// doChangeFees scan, which only affects whether UpdatePreInvoicedTables
						// runs.
						db.AddInParameter(dbCommand, "@bSplitBillingChanged", DbType.Boolean, ReadProperty(splitBillingChangedProperty));
                        // Fee Revisions
                        db.AddInParameter(dbCommand, "@TotRev", DbType.Decimal, ReadProperty(totRevProperty));
                        db.AddInParameter(dbCommand, "@LM", DbType.Decimal, ReadProperty(lmProperty));
                        db.AddInParameter(dbCommand, "@RRAF", DbType.Decimal, ReadProperty(rrafProperty));
                        db.AddInParameter(dbCommand, "@RROn", DbType.Boolean, ReadProperty(rROnProperty));
                        // RRAfterDate is sent as null when empty and as its DBValue otherwise, the
                        // same as the other SmartDate parameters.
                        db.AddInParameter(dbCommand, "@RRAfterDate", DbType.DateTime, ReadProperty<SmartDate>(rRAfterDateProperty).IsEmpty ? null : ReadProperty<SmartDate>(rRAfterDateProperty).DBValue);
                        db.AddInParameter(dbCommand, "@RRDel", DbType.Boolean, ReadProperty(rRDelProperty));
                        db.AddInParameter(dbCommand, "@RRChg", DbType.Boolean, ReadProperty(rRChgProperty));
                        db.AddInParameter(dbCommand, "@RRTimeChg", DbType.Boolean, ReadProperty(rRTimeChgProperty));
                        db.AddInParameter(dbCommand, "@RRExpChg", DbType.Boolean, ReadProperty(rRExpChgProperty));
                        // Sent as Boolean even though the name suggests a category. @CurrencyToUse
                        // below is also Boolean, while @BillingRateToUse is Int32.
                        db.AddInParameter(dbCommand, "@CostCenterType", DbType.Boolean, ReadProperty(costCenterTypeProperty));
                        db.AddInParameter(dbCommand, "@DrGLTime", DbType.Guid, ReadProperty(drGLTimeProperty).DBValue);
                        db.AddInParameter(dbCommand, "@CrGLTime", DbType.Guid, ReadProperty(crGLTimeProperty).DBValue);
                        db.AddInParameter(dbCommand, "@LockTEXfer", DbType.Boolean, ReadProperty(lockTEXferProperty));
                        //Albezo 4.5
						db.AddInParameter(dbCommand, "@LockDeSubmitTime", DbType.Boolean, ReadProperty(lockDeSubmitTimeProperty));
						db.AddInParameter(dbCommand, "@ExpenseMinimum", DbType.Decimal, ReadProperty(expenseMinimumProperty));
						db.AddInParameter(dbCommand, "@DefaultBillingRole", DbType.Guid, ReadProperty(defaultBillingRoleProperty).DBValue);
						db.AddInParameter(dbCommand, "@EnableAutoUpdateRate", DbType.Boolean, ReadProperty(enableAutoUpdateRateProperty));
						db.AddInParameter(dbCommand, "@EnableAutoUpdateCost", DbType.Boolean, ReadProperty(enableAutoUpdateCostProperty));
						// Albezo 4.5
						db.AddInParameter(dbCommand, "@OvertimePercentage", DbType.Decimal, ReadProperty(overtimePercentageProperty));
                        db.AddInParameter(dbCommand, "@CostCenterId", DbType.Guid, ReadProperty(costCenterIdProperty).DBValue);

                        // Albezo 4.6
                        db.AddInParameter(dbCommand, "@OverrideTaskRestriction", DbType.Boolean, ReadProperty(overrideTaskRestrictionProperty));

                        // Albezo 4.6.2
                        db.AddInParameter(dbCommand, "@AllowPrjResourceRequest", DbType.Boolean, ReadProperty(allowPrjResourceRequestProperty));
                        db.AddInParameter(dbCommand, "@AllowTaskResourceRequest", DbType.Boolean, ReadProperty(allowTaskResourceRequestProperty));    // 4.6.3

                        // Albezo 4.8
                        db.AddInParameter(dbCommand, "@CreatedFrom", DbType.String, ReadProperty(createdFromProperty));

                        // Albezo 5.4.2
                        db.AddInParameter(dbCommand, "@CurrencyToUse", DbType.Boolean, ReadProperty(currencyToUseProperty));
                        db.AddInParameter(dbCommand, "@BillingRateToUse", DbType.Int32, ReadProperty(billingRateToUseProperty));

                        // Limits
                        db.AddInParameter(dbCommand, "@AllItemsAmountLimit", DbType.Decimal, ReadProperty(allItemsAmountLimitProperty));
                        db.AddInParameter(dbCommand, "@RejectAllItemsAmount", DbType.Boolean, ReadProperty(rejectAllItemsAmountProperty));
                        // Each limit has a reject flag and a warn flag. When reject is on, the
                        // warn parameter is forced to true whatever its own property holds.
                        // Example: RejectAllItemsAmount true with WarnAllItemsAmount false sends
                        // @WarnAllItemsAmount = true. With reject false, the warn property is sent
                        // unchanged. The entity's warn property itself is never modified.
                        if (ReadProperty(rejectAllItemsAmountProperty))
                        {
                            db.AddInParameter(dbCommand, "@WarnAllItemsAmount", DbType.Boolean, true);
                        }
                        else
                        {
                            db.AddInParameter(dbCommand, "@WarnAllItemsAmount", DbType.Boolean, ReadProperty(warnAllItemsAmountProperty));
                        }
                        db.AddInParameter(dbCommand, "@TimeAmountLimit", DbType.Decimal, ReadProperty(timeAmountLimitProperty));
                        db.AddInParameter(dbCommand, "@RejectTimeAmount", DbType.Boolean, ReadProperty(rejectTimeAmountProperty));
                        // Time amount follows the same rule: reject implies warn in the parameter
                        // only.
                        if (ReadProperty(rejectTimeAmountProperty))
                        {
                            db.AddInParameter(dbCommand, "@WarnTimeAmount", DbType.Boolean, true);
                        }
                        else
                        {
                            db.AddInParameter(dbCommand, "@WarnTimeAmount", DbType.Boolean, ReadProperty(warnTimeAmountProperty));
                        }
                        db.AddInParameter(dbCommand, "@TimeEffortLimit", DbType.Decimal, ReadProperty(timeEffortLimitProperty));
                        db.AddInParameter(dbCommand, "@RejectTimeEffort", DbType.Boolean, ReadProperty(rejectTimeEffortProperty));
                        // Time effort uses the same reject-implies-warn rule.
                        if (ReadProperty(rejectTimeEffortProperty))
                        {
                            db.AddInParameter(dbCommand, "@WarnTimeEffort", DbType.Boolean, true);
                        }
                        else
                        {
                            db.AddInParameter(dbCommand, "@WarnTimeEffort", DbType.Boolean, ReadProperty(warnTimeEffortProperty));
                        }
                        db.AddInParameter(dbCommand, "@RequestTimeAmountLimit", DbType.Decimal, ReadProperty(requestTimeAmountLimitProperty));
                        db.AddInParameter(dbCommand, "@RejectRequestTimeAmount", DbType.Boolean, ReadProperty(rejectRequestTimeAmountProperty));
                        // Requested time amount uses the same rule.
                        if (ReadProperty(rejectRequestTimeAmountProperty))
                        {
                            db.AddInParameter(dbCommand, "@WarnRequestTimeAmount", DbType.Boolean, true);
                        }
                        else
                        {
                            db.AddInParameter(dbCommand, "@WarnRequestTimeAmount", DbType.Boolean, ReadProperty(warnRequestTimeAmountProperty));
                        }
                        db.AddInParameter(dbCommand, "@RequestTimeEffortLimit", DbType.Decimal, ReadProperty(requestTimeEffortLimitProperty));
                        db.AddInParameter(dbCommand, "@RejectRequestTimeEffort", DbType.Boolean, ReadProperty(rejectRequestTimeEffortProperty));
                        if (ReadProperty(rejectRequestTimeEffortProperty))
                        {
                            db.AddInParameter(dbCommand, "@WarnRequestTimeEffort", DbType.Boolean, true);
                        }
                        else
                        {
                            db.AddInParameter(dbCommand, "@WarnRequestTimeEffort", DbType.Boolean, ReadProperty(warnRequestTimeEffortProperty));
                        }
                        db.AddInParameter(dbCommand, "@ProductAmountLimit", DbType.Decimal, ReadProperty(productAmountLimitProperty));
                        db.AddInParameter(dbCommand, "@RejectProductAmount", DbType.Boolean, ReadProperty(rejectProductAmountProperty));
                        // Product amount uses the same rule. Product quantity, expense amount,
                        // expense quantity, fixed fee amount and additional items amount below
                        // repeat it.
                        if (ReadProperty(rejectProductAmountProperty))
                        {
                            db.AddInParameter(dbCommand, "@WarnProductAmount", DbType.Boolean, true);
                        }
                        else
                        {
                            db.AddInParameter(dbCommand, "@WarnProductAmount", DbType.Boolean, ReadProperty(warnProductAmountProperty));
                        }
                        db.AddInParameter(dbCommand, "@ProductQuantityLimit", DbType.Decimal, ReadProperty(productQuantityLimitProperty));
                        db.AddInParameter(dbCommand, "@RejectProductQuantity", DbType.Boolean, ReadProperty(rejectProductQuantityProperty));
                        if (ReadProperty(rejectProductQuantityProperty))
                        {
                            db.AddInParameter(dbCommand, "@WarnProductQuantity", DbType.Boolean, true);
                        }
                        else
                        {
                            db.AddInParameter(dbCommand, "@WarnProductQuantity", DbType.Boolean, ReadProperty(warnProductQuantityProperty));
                        }
                        db.AddInParameter(dbCommand, "@ExpenseAmountLimit", DbType.Decimal, ReadProperty(expenseAmountLimitProperty));
                        db.AddInParameter(dbCommand, "@RejectExpenseAmount", DbType.Boolean, ReadProperty(rejectExpenseAmountProperty));
                        if (ReadProperty(rejectExpenseAmountProperty))
                        {
                            db.AddInParameter(dbCommand, "@WarnExpenseAmount", DbType.Boolean, true);
                        }
                        else
                        {
                            db.AddInParameter(dbCommand, "@WarnExpenseAmount", DbType.Boolean, ReadProperty(warnExpenseAmountProperty));
                        }
                        db.AddInParameter(dbCommand, "@ExpenseQuantityLimit", DbType.Decimal, ReadProperty(expenseQuantityLimitProperty));
                        db.AddInParameter(dbCommand, "@RejectExpenseQuantity", DbType.Boolean, ReadProperty(rejectExpenseQuantityProperty));
                        if (ReadProperty(rejectExpenseQuantityProperty))
                        {
                            db.AddInParameter(dbCommand, "@WarnExpenseQuantity", DbType.Boolean, true);
                        }
                        else
                        {
                            db.AddInParameter(dbCommand, "@WarnExpenseQuantity", DbType.Boolean, ReadProperty(warnExpenseQuantityProperty));
                        }
                        db.AddInParameter(dbCommand, "@FixedFeeAmountLimit", DbType.Decimal, ReadProperty(fixedFeeAmountLimitProperty));
                        db.AddInParameter(dbCommand, "@RejectFixedFeeAmount", DbType.Boolean, ReadProperty(rejectFixedFeeAmountProperty));
                        // Fixed fee amount: @WarnFixedFeeAmount is true whenever
                        // @RejectFixedFeeAmount is true.
                        if (ReadProperty(rejectFixedFeeAmountProperty))
                        {
                            db.AddInParameter(dbCommand, "@WarnFixedFeeAmount", DbType.Boolean, true);
                        }
                        else
                        {
                            db.AddInParameter(dbCommand, "@WarnFixedFeeAmount", DbType.Boolean, ReadProperty(warnFixedFeeAmountProperty));
                        }
                        db.AddInParameter(dbCommand, "@AdditionalItemsAmountLimit", DbType.Decimal, ReadProperty(additionalItemsAmountLimitProperty));
                        db.AddInParameter(dbCommand, "@RejectAdditionalItemsAmount", DbType.Boolean, ReadProperty(rejectAdditionalItemsAmountProperty));
                        // Additional items amount, the last of the paired limits, follows the same
                        // reject-implies-warn rule.
                        if (ReadProperty(rejectAdditionalItemsAmountProperty))
                        {
                            db.AddInParameter(dbCommand, "@WarnAdditionalItemsAmount", DbType.Boolean, true);
                        }
                        else
                        {
                            db.AddInParameter(dbCommand, "@WarnAdditionalItemsAmount", DbType.Boolean, ReadProperty(warnAdditionalItemsAmountProperty));
                        }

                        // The invoice GL account parameters take their values from differently
                        // named properties: @InvoiceTimeGLAId from timeGLAIdProperty,
                        // @InvoiceReqProductGLAId from requestProductGLAIdProperty,
                        // @InvoiceAddItemsGLAId from additionalItemsGLAIdProperty, and so on.
                        // Match them by this mapping, not by name.
                        db.AddInParameter(dbCommand, "@InvoiceTimeGLAId", DbType.Guid, ReadProperty(timeGLAIdProperty).DBValue);
                        db.AddInParameter(dbCommand, "@InvoiceRequestTimeGLAId", DbType.Guid, ReadProperty(requestTimeGLAIdProperty).DBValue);
                        db.AddInParameter(dbCommand, "@InvoiceExpenseGLAId", DbType.Guid, ReadProperty(expenseGLAIdProperty).DBValue);
                        db.AddInParameter(dbCommand, "@InvoiceReqProductGLAId", DbType.Guid, ReadProperty(requestProductGLAIdProperty).DBValue);
                        db.AddInParameter(dbCommand, "@InvoiceAddItemsGLAId", DbType.Guid, ReadProperty(additionalItemsGLAIdProperty).DBValue);

                        // Workflow email default
                        db.AddInParameter(dbCommand, "@InvoiceEmailTo", DbType.String, ReadProperty(InvoiceEmailToProperty));
                        // The invoice email fields are plain strings, passed as read.
                        db.AddInParameter(dbCommand, "@InvoiceEmailCc", DbType.String, ReadProperty(InvoiceEmailCcProperty));
                        db.AddInParameter(dbCommand, "@InvoiceEmailSubject", DbType.String, ReadProperty(InvoiceEmailSubjectProperty));
                        db.AddInParameter(dbCommand, "@InvoiceEmailComment", DbType.String, ReadProperty(InvoiceEmailCommentProperty));
                        // Runs the update inside trans. The returned affected-row count is
                        // discarded, so an update that matches no row does not raise an error
                        // here.
                        dbCommand.ExecuteNonQuery();

                    }

                    // Runs after the main row is written and before the children are saved. It is
                    // inside the try, so an exception from it also rolls back the engagement
                    // update.
                    CreateTraceHistoryRecordForUpdate();

                    // Same IsDirty test as the fee scan above, so an unchanged rule collection is
                    // not saved.
                    if (SplitBillingRule.IsDirty)
                    {
                        // Given the shared transaction, so rule changes commit or roll back
                        // together with the engagement row.
                        SaveSplitBillingRules(trans);
                    }

                    // fetch changes to the child objects and save them to the database.
                    this.FieldManager.UpdateChildren(trans);

                    // Runs after the rules and the children are saved, so inside the transaction
                    // it sees their new state. It is skipped when no split billing rule with a
                    // positive percentage was added, removed or edited.
                    if (doChangeFees)
                    {
                        // Shares trans, so any failure here undoes the main row and the child
                        // saves as well.
                        UpdatePreInvoicedTables(trans);
                    }                                        

                    // Reached only when every earlier step succeeded. All writes made through
                    // trans then become permanent together.
                    trans.Commit();

                    // Runs after the commit, so demand changes are published only for a save that
                    // has reached the database.
                    PublishDemandChanges();

                }
                catch (System.Exception)
                {
                    // Any exception raised before the commit undoes everything done through trans:
                    // the main row, the split billing rules, the children and the pre-invoiced
                    // tables.
                    trans.Rollback();
                    // A bare throw rethrows the same exception with its original stack trace. The
                    // outer using still disposes the connection.
                    throw;
                }
            }
        }
    }

}
