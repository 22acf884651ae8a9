/*
 * Builds a new engagement as a copy of an existing one when the CSLA data portal is asked to
 * create an EngagementEntity with copy criteria. The method reads the source engagement by its
 * parent id and sets up this object's reference-type properties and lists. It then copies the
 * source's values one field at a time with LoadProperty, giving the copy the new id from the
 * criteria, a link back to its source and a "Copy" origin marker. Before finishing, it queries
 * WorkgroupMember for the source's billing manager and aborts the create with
 * RecordNotFoundException when no current membership row comes back. Only after all values are in
 * place does it start property tracking and run the business rules.
 */
using System;
using System.Data;
using System.Text;
using Albezo.CommonServices.BO;
using Csla;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;

namespace Albezo.BusinessServices.Engagement
{
    public partial class EngagementEntity : CPBusinessBase<EngagementEntity>, IChangeTracking, IPropertyTracking, IMetadata
    {
      
        /// <summary>
        /// Used to create a copy of an Engagemnt.
        /// </summary>
        /// <param name="criteria">Contains the active Engagements ID, the ID of the new Engagement to create.</param>
        protected void DataPortal_Create(CriteriaCopyEngagement criteria)
        {
            // The whole source engagement is fetched through the public factory before anything on
            // this object is touched, so a failure here leaves the new object unpopulated. Every
            // copied value below is read from this instance; the criteria supply only the new id
            // and the parent id.
            EngagementEntity savedEngagement = EngagementEntity.GetEngagement(criteria.ParentEngagementId);
            // Both initializers run ahead of every LoadProperty call below, so the copied values
            // are written after whatever these set up.
            this.InitializeReferenceTypeProperties();
            this.InitializeLists();

            // Identity-style properties are rebuilt as new IdentityField objects from the source's
            // parts, so the copy does not hold the source's field instances. Customer carries Id,
            // Name and AlternateName, while most identity fields below pass only Id and Name, so
            // their alternate names are not carried over.
            this.LoadProperty(customerIdProperty, new IdentityField<Guid>(savedEngagement.CustomerId.Id, savedEngagement.CustomerId.Name, savedEngagement.CustomerId.AlternateName));
            // The copy's key comes from the criteria, not the source. This, the parent id and the
            // origin marker further down are the only values not read from savedEngagement.
            this.LoadProperty(engagementIdProperty, criteria.NewEngagementId);
            // Name is copied unchanged, so nothing in this method makes the copy's name differ
            // from the source's.
            this.LoadProperty(nameProperty, savedEngagement.Name);
            this.LoadProperty(descriptionProperty, savedEngagement.Description);
            // The billing manager is loaded here from the source and loaded again with the same Id
            // and Name only if the workgroup check further down finds a row.
            this.LoadProperty(billingManagerIdProperty, new IdentityField<Guid?>(savedEngagement.BillingManagerId.Id, savedEngagement.BillingManagerId.Name));
            // The generic argument varies by field: string-keyed lookups such as status and
            // currency use IdentityField<string>, optional links use Guid?, and links typed as
            // non-nullable use Guid.
            this.LoadProperty(engagementStatusProperty, new IdentityField<string>(savedEngagement.EngagementStatus.Id, savedEngagement.EngagementStatus.Name));
            this.LoadProperty(lineOfBusinessProperty, new IdentityField<Guid?>(savedEngagement.LineOfBusiness.Id, savedEngagement.LineOfBusiness.Name));
            this.LoadProperty(contractNumberProperty, savedEngagement.ContractNumber);
            this.LoadProperty(contractTypeProperty, new IdentityField<Guid?>(savedEngagement.ContractType.Id, savedEngagement.ContractType.Name));
            this.LoadProperty(contractAmountProperty, savedEngagement.ContractAmount);

            this.LoadProperty(effectiveDateProperty, savedEngagement.EffectiveDate);

            this.LoadProperty(billingOfficeIdProperty, new IdentityField<Guid?>(savedEngagement.BillingOfficeId.Id, savedEngagement.BillingOfficeId.Name));
            this.LoadProperty(billingCurrencyProperty, new IdentityField<string>(savedEngagement.BillingCurrency.Id, savedEngagement.BillingCurrency.Name));
            this.LoadProperty(paymentTermsProperty, new IdentityField<Guid?>(savedEngagement.PaymentTerms.Id, savedEngagement.PaymentTerms.Name));
            this.LoadProperty(otherBillingInformationProperty, savedEngagement.OtherBillingInformation);
            this.LoadProperty(billingTypeProperty, new IdentityField<string>(savedEngagement.BillingType.Id, savedEngagement.BillingType.Name));
            this.LoadProperty(expenseBillingTypeProperty, new IdentityField<string>(savedEngagement.ExpenseBillingType.Id, savedEngagement.ExpenseBillingType.Name));
            this.LoadProperty(expenseBillingPercentageProperty, savedEngagement.ExpenseBillingPercentage);
            this.LoadProperty(invoiceMaximumProperty, savedEngagement.InvoiceMaximum);
            this.LoadProperty(TaxOnSumProperty, savedEngagement.TaxOnSum);
            this.LoadProperty(maximumAmountProperty, savedEngagement.MaximumAmount);
            this.LoadProperty(preventTaxChangesProperty, savedEngagement.PreventTaxChanges);
            this.LoadProperty(mainContactProperty, new IdentityField<Guid?>(savedEngagement.MainContact.Id, savedEngagement.MainContact.Name));
            this.LoadProperty(billableProperty, savedEngagement.Billable);
            // Expense approver, alternate approver and the delegate approvers below are copied as
            // they stand, so the copy starts with the same approver assignments as the source.
            this.LoadProperty(expenseApproverIdProperty, new IdentityField<Guid>(savedEngagement.ExpenseApproverId.Id, savedEngagement.ExpenseApproverId.Name));
            this.LoadProperty(altExpenseApproverProperty, new IdentityField<Guid>(savedEngagement.AltExpenseApprover.Id, savedEngagement.AltExpenseApprover.Name));
            this.LoadProperty(expenseApprovalDelegatedProperty, savedEngagement.ExpenseApprovalDelegated);
            this.LoadProperty(expenseMinimumProperty, savedEngagement.ExpenseMinimum);
            this.LoadProperty(useTwoLevelApprovalProperty, savedEngagement.UseTwoLevelApproval);
            this.LoadProperty(secondLevelApproverProperty, new IdentityField<Guid?>(savedEngagement.SecondLevelApprover.Id, savedEngagement.SecondLevelApprover.Name));
            this.LoadProperty(useTwoLevelOnContractOverageProperty, savedEngagement.UseTwoLevelOnContractOverage);
            this.LoadProperty(useTwoLevelOnWOffsProperty, savedEngagement.UseTwoLevelOnWOffs);
            // The time approver and its alternate and delegate counterparts are copied the same
            // way as the expense approvers.
            this.LoadProperty(timeApproverIDProperty, new IdentityField<Guid>(savedEngagement.TimeApproverID.Id, savedEngagement.TimeApproverID.Name));
            this.LoadProperty(defaultBillingRoleProperty, new IdentityField<Guid?>(savedEngagement.DefaultBillingRole.Id, savedEngagement.DefaultBillingRole.Name));
            this.LoadProperty(overtimeProperty, savedEngagement.Overtime);
            this.LoadProperty(overtimePercentageProperty, savedEngagement.OvertimePercentage);
            this.LoadProperty(allowProjectOverideProperty, savedEngagement.AllowProjectOveride);
            this.LoadProperty(altTimeApproverIDProperty, new IdentityField<Guid>(savedEngagement.AltTimeApproverID.Id, savedEngagement.AltTimeApproverID.Name));
            this.LoadProperty(timeApprovalDelegatedProperty, savedEngagement.TimeApprovalDelegated);
            this.LoadProperty(altTimeApproverDelegatedProperty, savedEngagement.AltTimeApproverDelegated);
            this.LoadProperty(delegateAltTimeApproverIdProperty, new IdentityField<Guid>(savedEngagement.DelegateAltTimeApproverId.Id, savedEngagement.DelegateAltTimeApproverId.Name));
            this.LoadProperty(delegateTimeApproverIdProperty, new IdentityField<Guid>(savedEngagement.DelegateTimeApproverId.Id, savedEngagement.DelegateTimeApproverId.Name));
            this.LoadProperty(altExpenseApprovalDelegatedProperty, savedEngagement.AltExpenseApprovalDelegated);
            this.LoadProperty(delegateExpenseApproverIdProperty, new IdentityField<Guid>(savedEngagement.DelegateExpenseApproverId.Id, savedEngagement.DelegateExpenseApproverId.Name));
            this.LoadProperty(delegateAltExpenseApproverIdProperty, new IdentityField<Guid>(savedEngagement.DelegateAltExpenseApproverId.Id, savedEngagement.DelegateAltExpenseApproverId.Name));
            this.LoadProperty(contractEndDateProperty, savedEngagement.ContractEndDate);
            this.LoadProperty(availableToAllProperty, savedEngagement.AvailableToAll);
            this.LoadProperty(opportunityIdProperty, new IdentityField<Guid>(savedEngagement.OpportunityId.Id, savedEngagement.OpportunityId.Name));
            this.LoadProperty(forceFixedFeeSelectionProperty, savedEngagement.ForceFixedFeeSelection);
            // Creation and update stamps and the deleted flag are taken from the source, not set
            // to the current user or time. CreatedBy and UpdatedBy keep AlternateName as well.
            this.LoadProperty(createdOnProperty, savedEngagement.CreatedOn);
            this.LoadProperty(createdByProperty, new IdentityField<Guid>(savedEngagement.CreatedBy.Id, savedEngagement.CreatedBy.Name, savedEngagement.CreatedBy.AlternateName));
            this.LoadProperty(updatedOnProperty, savedEngagement.UpdatedOn);
            this.LoadProperty(updatedByProperty, new IdentityField<Guid?>(savedEngagement.UpdatedBy.Id, savedEngagement.UpdatedBy.Name, savedEngagement.UpdatedBy.AlternateName));
            this.LoadProperty(deletedProperty, savedEngagement.Deleted);
            this.LoadProperty(showNetTaxProperty, savedEngagement.ShowNetTax);
            this.LoadProperty(netTaxProperty, savedEngagement.NetTax);
            // The fields from here through revAdjTotal are copied one-to-one, with no
            // recalculation for the new engagement.
            this.LoadProperty(rRDelProperty, savedEngagement.RRDel);
            this.LoadProperty(rRChgProperty, savedEngagement.RRChg);
            this.LoadProperty(rRExpChgProperty, savedEngagement.RRExpChg);
            this.LoadProperty(rROnProperty, savedEngagement.RROn);
            this.LoadProperty(rRAfterDateProperty, savedEngagement.RRAfterDate);
            this.LoadProperty(totRevProperty, savedEngagement.TotRev);
            this.LoadProperty(lmProperty, savedEngagement.Lm);
            this.LoadProperty(rrafProperty, savedEngagement.Rraf);
            this.LoadProperty(ppcProperty, savedEngagement.Ppc);
            this.LoadProperty(revPrevProperty, savedEngagement.RevPrev);
            this.LoadProperty(revPrevDateProperty, savedEngagement.RevPrevDate);
            this.LoadProperty(revTentProperty, savedEngagement.RevTent);
            this.LoadProperty(revRecProperty, savedEngagement.RevRec);
            this.LoadProperty(revRecDateProperty, savedEngagement.RevRecDate);
            this.LoadProperty(revAdjTotalProperty, savedEngagement.RevAdjTotal);

            // Invoice format is one of the few identity fields here that also keeps AlternateName.
            this.LoadProperty(invoiceformatidProperty, new IdentityField<Guid?>(savedEngagement.Invoiceformatid.Id, savedEngagement.Invoiceformatid.Name, savedEngagement.Invoiceformatid.AlternateName));
            this.LoadProperty(languagePreferenceProperty, new IdentityField<string>(savedEngagement.LanguagePreference.Id, savedEngagement.LanguagePreference.Name));
            this.LoadProperty(useAddressProperty, savedEngagement.UseAddress);
            this.LoadProperty(costCenterTypeProperty, savedEngagement.CostCenterType);
            this.LoadProperty(expenseGLAProperty, new IdentityField<string>(savedEngagement.ExpenseGLA.Id, savedEngagement.ExpenseGLA.Name));
            this.LoadProperty(drGLTimeProperty, new IdentityField<Guid>(savedEngagement.DrGLTime.Id, savedEngagement.DrGLTime.Name));
            this.LoadProperty(crGLTimeProperty, new IdentityField<Guid>(savedEngagement.CrGLTime.Id, savedEngagement.CrGLTime.Name));
            this.LoadProperty(rRTimeChgProperty, savedEngagement.RRTimeChg);
            this.LoadProperty(enableBatchInvoiceProperty, savedEngagement.EnableBatchInvoice);
            this.LoadProperty(enableProjectTimeApprovalProperty, savedEngagement.EnableProjectTimeApproval);
            this.LoadProperty(allowEditToAllProperty, savedEngagement.AllowEditToAll);
            this.LoadProperty(associatedWorkgroupProperty, new IdentityField<Guid?>(savedEngagement.AssociatedWorkgroup.Id, savedEngagement.AssociatedWorkgroup.Name));
            this.LoadProperty(allowHDOverrideProperty, savedEngagement.AllowHDOverride);
            this.LoadProperty(alternateNameProperty, savedEngagement.AlternateName);
            this.LoadProperty(helpDeskIdProperty, new IdentityField<Guid?>(savedEngagement.HelpDeskId.Id, savedEngagement.HelpDeskId.Name));
            this.LoadProperty(overrideTaskRestrictionProperty, savedEngagement.OverrideTaskRestriction);
            this.LoadProperty(allowPrjMgrBillContProperty, savedEngagement.AllowPrjMgrBillCont);
            // The template flag is copied with the rest, so a copy made from a template carries
            // the same template value.
            this.LoadProperty(templateProperty, savedEngagement.Template);
            this.LoadProperty(associatedEngagementProperty, new IdentityField<Guid?>(savedEngagement.AssociatedEngagement.Id, savedEngagement.AssociatedEngagement.Name));
            this.LoadProperty(lcidProperty, savedEngagement.Lcid);
            this.LoadProperty(delegateInvoiceApproverIDProperty, new IdentityField<Guid>(savedEngagement.DelegateInvoiceApproverID.Id, savedEngagement.DelegateInvoiceApproverID.Name));
            this.LoadProperty(delegateSLInvoiceApproverIDProperty, new IdentityField<Guid>(savedEngagement.DelegateSLInvoiceApproverID.Id, savedEngagement.DelegateSLInvoiceApproverID.Name));
            this.LoadProperty(workPerformedForProperty, new IdentityField<Guid>(savedEngagement.WorkPerformedFor.Id, savedEngagement.WorkPerformedFor.Name));
            this.LoadProperty(additionalContactIdProperty, new IdentityField<Guid>(savedEngagement.AdditionalContactId.Id, savedEngagement.AdditionalContactId.Name));
            this.LoadProperty(internalContactIdProperty, new IdentityField<Guid>(savedEngagement.InternalContactId.Id, savedEngagement.InternalContactId.Name));
            this.LoadProperty(userDefinedEngagementIdProperty, savedEngagement.UserDefinedEngagementId);
            this.LoadProperty(allLocationsProperty, savedEngagement.AllLocations);
            this.LoadProperty(allWorkCodesProperty, savedEngagement.AllWorkCodes);
            this.LoadProperty(fedAuditProperty, savedEngagement.FedAudit);
            this.LoadProperty(auditEnabledDateProperty, savedEngagement.AuditEnabledDate);
            this.LoadProperty(invoiceCommentsProperty, savedEngagement.InvoiceComments);
            this.LoadProperty(splitBillingProperty, savedEngagement.SplitBilling);
            // Split-billing settings, including the main engagement link, point at the same
            // targets as the source's.
            this.LoadProperty(mainEngagementIdProperty, new IdentityField<Guid>(savedEngagement.MainEngagementId.Id, savedEngagement.MainEngagementId.Name));
            this.LoadProperty(splitChangeDateProperty, savedEngagement.SplitChangeDate);
            this.LoadProperty(userMetaTagsProperty, savedEngagement.UserMetaTags);
            this.LoadProperty(systemMetaTagsProperty, savedEngagement.SystemMetaTags);
            this.LoadProperty(requestTimeCapitalProperty, savedEngagement.RequestTimeCapital);
            this.LoadProperty(enableAutoUpdateRateProperty, savedEngagement.EnableAutoUpdateRate);
            this.LoadProperty(allowPrjResourceRequestProperty, savedEngagement.AllowPrjResourceRequest);
            this.LoadProperty(allowTaskResourceRequestProperty, savedEngagement.AllowTaskResourceRequest);
            this.LoadProperty(costCenterIdProperty, new IdentityField<Guid>(savedEngagement.CostCenterId.Id, savedEngagement.CostCenterId.Name));
            this.LoadProperty(lockTEXferProperty, savedEngagement.LockTEXfer);
            this.LoadProperty(lockDeSubmitTimeProperty, savedEngagement.LockDeSubmitTime);
            this.LoadProperty(revTentDateProperty, savedEngagement.RevTentDate);
            this.LoadProperty(enableAutoUpdateCostProperty, savedEngagement.EnableAutoUpdateCost);
            this.LoadProperty(remitToAddressProperty, new IdentityField<Guid>(savedEngagement.RemitToAddress.Id, savedEngagement.RemitToAddress.Name));
            this.LoadProperty(taxOnRecordDateProperty, savedEngagement.TaxOnRecordDate);
            this.LoadProperty(showMainContactProperty, savedEngagement.ShowMainContact);
            this.LoadProperty(billToWorkLocationGroupIdProperty, new IdentityField<Guid?>(savedEngagement.BillToWorkLocationGroupId.Id, savedEngagement.BillToWorkLocationGroupId.Name));
            this.LoadProperty(billToWorkLocationIdProperty, new IdentityField<Guid?>(savedEngagement.BillToWorkLocationId.Id, savedEngagement.BillToWorkLocationId.Name));
            this.LoadProperty(workCodeCategoryIdProperty, new IdentityField<Guid?>(savedEngagement.WorkCodeCategoryId.Id, savedEngagement.WorkCodeCategoryId.Name));
            this.LoadProperty(workCodeIdProperty, new IdentityField<Guid?>(savedEngagement.WorkCodeId.Id, savedEngagement.WorkCodeId.Name));
            this.LoadProperty(requestIdProperty, new IdentityField<Guid?>(savedEngagement.RequestId.Id, savedEngagement.RequestId.Name));
            // Records which engagement the copy came from, taken from the criteria; it is the same
            // id used to fetch savedEngagement at the start.
            this.LoadProperty(ParentEngagementIdProperty, criteria.ParentEngagementId);
            // Stored as the literal text Copy rather than taken from the source, so the copy is
            // marked by how it was made, whatever the source's own origin value was.
            this.LoadProperty(createdFromProperty, "Copy");
            this.LoadProperty(alternateNameProperty, savedEngagement.AlternateName);
            this.LoadProperty(GroupByProjectResourceAndRateProperty, savedEngagement.GroupByProjectResourceAndRate);
            this.LoadProperty(TaxOnSumProperty, savedEngagement.TaxOnSum);
            // Limits are copied in groups of three per category: the limit value, then its reject
            // and warn settings. The copy therefore carries the same thresholds and reactions as
            // the source for all items, time, request time, products, expenses, fixed fees and
            // additional items.
            this.LoadProperty(allItemsAmountLimitProperty, savedEngagement.AllItemsAmountLimit);
            this.LoadProperty(rejectAllItemsAmountProperty, savedEngagement.RejectAllItemsAmount);
            this.LoadProperty(warnAllItemsAmountProperty, savedEngagement.WarnAllItemsAmount);
            this.LoadProperty(timeAmountLimitProperty, savedEngagement.TimeAmountLimit);
            this.LoadProperty(rejectTimeAmountProperty, savedEngagement.RejectTimeAmount);
            this.LoadProperty(warnTimeAmountProperty, savedEngagement.WarnTimeAmount);
            this.LoadProperty(timeEffortLimitProperty, savedEngagement.TimeEffortLimit);
            this.LoadProperty(rejectTimeEffortProperty, savedEngagement.RejectTimeEffort);
            this.LoadProperty(warnTimeEffortProperty, savedEngagement.WarnTimeEffort);
            this.LoadProperty(requestTimeAmountLimitProperty, savedEngagement.RequestTimeAmountLimit);
            this.LoadProperty(rejectRequestTimeAmountProperty, savedEngagement.RejectRequestTimeAmount);
            this.LoadProperty(warnRequestTimeAmountProperty, savedEngagement.WarnRequestTimeAmount);
            this.LoadProperty(requestTimeEffortLimitProperty, savedEngagement.RequestTimeEffortLimit);
            this.LoadProperty(rejectRequestTimeEffortProperty, savedEngagement.RejectRequestTimeEffort);
            this.LoadProperty(warnRequestTimeEffortProperty, savedEngagement.WarnRequestTimeEffort);
            this.LoadProperty(productAmountLimitProperty, savedEngagement.ProductAmountLimit);
            this.LoadProperty(rejectProductAmountProperty, savedEngagement.RejectProductAmount);
            this.LoadProperty(warnProductAmountProperty, savedEngagement.WarnProductAmount);
            this.LoadProperty(productQuantityLimitProperty, savedEngagement.ProductQuantityLimit);
            this.LoadProperty(rejectProductQuantityProperty, savedEngagement.RejectProductQuantity);
            this.LoadProperty(warnProductQuantityProperty, savedEngagement.WarnProductQuantity);
            this.LoadProperty(expenseAmountLimitProperty, savedEngagement.ExpenseAmountLimit);
            this.LoadProperty(rejectExpenseAmountProperty, savedEngagement.RejectExpenseAmount);
            this.LoadProperty(warnExpenseAmountProperty, savedEngagement.WarnExpenseAmount);
            this.LoadProperty(expenseQuantityLimitProperty, savedEngagement.ExpenseQuantityLimit);
            this.LoadProperty(rejectExpenseQuantityProperty, savedEngagement.RejectExpenseQuantity);
            this.LoadProperty(warnExpenseQuantityProperty, savedEngagement.WarnExpenseQuantity);
            this.LoadProperty(fixedFeeAmountLimitProperty, savedEngagement.FixedFeeAmountLimit);
            this.LoadProperty(rejectFixedFeeAmountProperty, savedEngagement.RejectFixedFeeAmount);
            this.LoadProperty(warnFixedFeeAmountProperty, savedEngagement.WarnFixedFeeAmount);
            this.LoadProperty(additionalItemsAmountLimitProperty, savedEngagement.AdditionalItemsAmountLimit);
            this.LoadProperty(rejectAdditionalItemsAmountProperty, savedEngagement.RejectAdditionalItemsAmount);
            this.LoadProperty(warnAdditionalItemsAmountProperty, savedEngagement.WarnAdditionalItemsAmount);
            // GL account links for each item type are rebuilt from Id and Name only.
            this.LoadProperty(timeGLAIdProperty, new IdentityField<Guid?>(savedEngagement.TimeGLAId.Id, savedEngagement.TimeGLAId.Name));
            this.LoadProperty(requestTimeGLAIdProperty, new IdentityField<Guid?>(savedEngagement.RequestTimeGLAId.Id, savedEngagement.RequestTimeGLAId.Name));
            this.LoadProperty(expenseGLAIdProperty, new IdentityField<Guid?>(savedEngagement.ExpenseGLAId.Id, savedEngagement.ExpenseGLAId.Name));
            this.LoadProperty(requestProductGLAIdProperty, new IdentityField<Guid?>(savedEngagement.RequestProductGLAId.Id, savedEngagement.RequestProductGLAId.Name));
            this.LoadProperty(additionalItemsGLAIdProperty, new IdentityField<Guid?>(savedEngagement.AdditionalItemsGLAId.Id, savedEngagement.AdditionalItemsGLAId.Name));
            // Invoice email settings are copied as plain values.
            this.LoadProperty(InvoiceEmailToProperty, savedEngagement.InvoiceEmailTo);
            this.LoadProperty(InvoiceEmailCcProperty, savedEngagement.InvoiceEmailCc);
            this.LoadProperty(InvoiceEmailSubjectProperty, savedEngagement.InvoiceEmailSubject);
            this.LoadProperty(InvoiceEmailCommentProperty, savedEngagement.InvoiceEmailComment);


            // The check runs after all properties are loaded. If it fails, the populated object is
            // discarded through the exception, not returned half-built.
            var Database = CPUtilities.CreateDatabase();
            StringBuilder sbCommand = new StringBuilder();
            // Only rows with Historical=0 count, so a billing manager whose memberships are all
            // historical fails the check just like one with no memberships.
            sbCommand.Append("SELECT Workgroupid FROM WorkgroupMember WHERE Historical=0 AND Resourceid=@resourceid");
            using (var cmd = CPUtilities.GetSqlStringCommand(Database, sbCommand.ToString()))
            {                
                // The bound value is the string form of the source's BillingManagerId
                // IdentityField, passed as DbType.String, not the Id property itself. Whether a
                // row matches depends on what that conversion produces.
                Database.AddInParameter(cmd, "@resourceid", DbType.String, savedEngagement.BillingManagerId.ToString());
                // Reader and command are both in using blocks, so they are disposed on the throw
                // path as well as on normal exit.
                using (var reader = new CPSafeDataReader(Database.ExecuteReader(cmd)))
                {
                    // A single Read only tests whether at least one row exists. The returned
                    // Workgroupid is never read, and any further rows are ignored.
                    if (reader.Read())
                    {
                        // Rebuilds the billing manager from the same source Id and Name as the
                        // first load, so a passing check leaves the value as it already was.
                        this.LoadProperty(billingManagerIdProperty, new IdentityField<Guid?>(savedEngagement.BillingManagerId.Id, savedEngagement.BillingManagerId.Name));
                    }
                    else
                    {
                        // A missing current membership row ends the create: the exception leaves
                        // the data portal call, SetupPropertyTracking and CheckRules are skipped,
                        // and the caller gets no copy.
                        throw new RecordNotFoundException();
                    }
                }
            }

            // Runs only after every LoadProperty, including the conditional billing-manager
            // reload, so tracking is set up on the finished copied state.
            SetupPropertyTracking();
            // LoadProperty does not trigger rule checks, so the rules are run here over all the
            // copied values. Any values inherited from the source that break a rule are recorded
            // as broken rules on the new object rather than thrown.
            this.BusinessRules.CheckRules();
        }
    }
}
