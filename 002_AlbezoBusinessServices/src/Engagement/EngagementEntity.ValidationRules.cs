using System;
using System.Linq;
using System.Collections.Generic;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Csla;
using Csla.Serialization;
using Csla.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.Globalization;
using Csla.Serialization.Mobile;
using System.Data.SqlClient;


namespace Albezo.BusinessServices.Engagement
{
    public partial class EngagementEntity : CPBusinessBase<EngagementEntity>
    {
        /// <summary>
        /// CHECK RULE
        /// A business rule that validates that split billings add up to 100%.  
        /// </summary>
        private class ValidateSplitBillingsPercentageTotalRule : CPBusinessRule
        {

            #region "Constructor"
            public ValidateSplitBillingsPercentageTotalRule(Csla.Core.IPropertyInfo primaryProperty, string pageContentId, string invoiceCaption, int apiErrorCode)
                : base(primaryProperty, string.Empty, invoiceCaption, apiErrorCode)
            {
                this.InputProperties = new List<Csla.Core.IPropertyInfo> { primaryProperty };
            }
            #endregion

            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                EngagementEntity model = (EngagementEntity)context.Target;
                // A non-empty split list has to total exactly 100; an empty one is allowed.
                if (model.SplitBillingRule.Count != 0)
                {
                    // Compares the exact decimal sum, so a split such as 33.33 + 33.33 + 33.34
                    // passes while 33.33 three times (99.99) fails. An empty split list is never
                    // checked, so an engagement with no splits always passes.
                    if (model.SplitBillingRule.Sum(t => System.Convert.ToDecimal(t.Percentage)) != 100)
                    {
                        string errorMessage = PageContentNameValueList.GetStrings(new[] { "96063" }).GetPageContentValue("96063");
                        context.AddErrorResult(this.PrimaryProperty, errorMessage);
                    }
                }
            }

        }

        /// <summary>
        /// CHECK RULE
        /// A business rule that validates that the administration page contains a valid record in the daily rates
        /// if the field UseBODailyRates is checked.
        /// </summary>
        private class ValidateUseBODailyConversionRule : CPBusinessRule
        {
            /// <summary>
            /// The caption for the engagement.
            /// </summary>
            public string EngagementCaption { get; private set; }

            #region "Constructor"
            public ValidateUseBODailyConversionRule(Csla.Core.IPropertyInfo primaryProperty, string pageContentId, string engagementCaption, int apiErrorCode)
                : base(primaryProperty, string.Empty, engagementCaption, apiErrorCode)
            {
                EngagementCaption = engagementCaption;
            }
            #endregion


            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                EngagementEntity model = (EngagementEntity)context.Target;

                // Only external clients are checked, and only when the entity is new or changed
                // and not marked for deletion. Deleted or unchanged records would otherwise raise
                // errors the user can't act on.
                if (model.ExternalClient) //See if they are an external client
                {
                    //Check if we are new or dirty.
                    if (model.IsNew || model.IsDirty)
                    {
                        //Check if we are deleted.  If we don't check this we get false errors.
                        if (!model.IsDeleted)
                        {
                            //Check to see if we have set billing type or not.  If we don't check this we get false errors.
                            if (model.BillingType.ToString() != string.Empty)
                            {
                                // Billing types H, MH and F can't use the billing office daily
                                // conversion at all, so an error is raised here and the rule stops
                                // before the daily rate lookup.
                                if (model.BillingType.ToString() == "H" || model.BillingType.ToString() == "MH" || model.BillingType.ToString() == "F")
                                {
                                    if (model.UseBODailyConversion)
                                    {
                                        //Setup error.
                                        string errorMessage = PageContentNameValueList.GetStrings(new string[] { "62777" }).GetPageContentValue("62777",EngagementCaption);

                                        //Add error
                                        context.AddErrorResult(errorMessage);


                                        //return
                                        return;
                                    }

                                }
                                else
                                {
                                    //Check if we are using BO Daily Rate and if we have a billing office.
                                    if (model.UseBODailyConversion && !model.BillingOfficeId.IsEmpty && (Guid)model.BillingOfficeId.DBValue != new Guid(NULLID))
                                    {
                                        //Check we have a record in the BO Daily Rates for our Billing Office.
                                        if (Albezo.BusinessServices.Engagement.CheckCommand.IsBOHasDailyRateSetup(new Guid(model.BillingOfficeId.Id.ToString())).Found == false)
                                        {
                                            //Setup error.
                                            string errorMessage = PageContentNameValueList.GetStrings(new string[] { "62778" }).GetPageContentValue("62778", EngagementCaption);

                                            //Add error
                                            context.AddErrorResult(errorMessage);
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// CHECK RULE
        /// A business rule that validates that the administration page contains a valid record in the daily rates
        /// if the field GroupByProjectResourceAndRate is checked.
        /// 
        /// </summary>
        private class ValidateGroupByProjectResourceAndRateRule : CPBusinessRule
        {
            /// <summary>
            /// Resource Caption
            /// </summary>
            public string ResourceCaption { get; private set; }

            /// <summary>
            /// The caption for the engagement.
            /// </summary>
            public string EngagementCaption { get; private set; }

            #region "Constructor"
            public ValidateGroupByProjectResourceAndRateRule(Csla.Core.IPropertyInfo primaryProperty, string resourceCaption, string engagementCaption, int apiErrorCode)
                : base(primaryProperty, string.Empty, resourceCaption, apiErrorCode)
            {
                ResourceCaption = resourceCaption;
                EngagementCaption = engagementCaption;
            }
            #endregion

            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                EngagementEntity model = (EngagementEntity)context.Target;

                // Grouping by project, resource and rate is allowed only with daily conversion on
                // and a billing type other than H, MH or F. Every other combination with grouping
                // turned on raises one of the two errors below.
                if (model.ExternalClient) //See if they are an external client
                {
                    if (model.IsNew || model.IsDirty)
                    {
                        if (!model.IsDeleted)
                        {
                            
                            //Check if we are using Daily Rates.
                            if (model.UseBODailyConversion == true)
                            {
                                //Check if we have set the billing type or not.  If we don't check this before accessing it we get false errors.
                                if (model.BillingType.ToString() != string.Empty && (model.BillingType.ToString() == "H" || model.BillingType.ToString() == "MH" || model.BillingType.ToString() == "F"))
                                {
                                    // With daily conversion on, grouping by resource and rate is
                                    // rejected for billing types H, MH and F. It is allowed for
                                    // the other types.
                                    if (model.GroupByProjectResourceAndRate == true)
                                    {
                                        //Get error
                                        string errorMessage = PageContentNameValueList.GetStrings(new string[] { "71659" }).GetPageContentValue("71659", ResourceCaption, EngagementCaption);

                                        //Add error
                                        context.AddErrorResult(errorMessage);

                                        // return
                                        return;

                                    }

                                }
                             
                                

                            }
                            else
                            {
                                //Check to see if Group by project resource and rate is checked.
                                if (model.GroupByProjectResourceAndRate == true)
                                {
                                    //Get error
                                    string errorMessage = PageContentNameValueList.GetStrings(new string[] { "56548" }).GetPageContentValue("56548", ResourceCaption, EngagementCaption);

                                    //Add error
                                    context.AddErrorResult(errorMessage);
                                }
                            }

                        }
                    }
                }
            }
        }

        /// <summary>
        /// CHECK RULE
        /// A business rule that validates that TaxOnSum is checked if staying with the old GST 
        /// </summary>
        private class ValidateTaxOnRule : CPBusinessRule
        {

            /// <summary>
            /// The Caption for the Invoice
            /// </summary>
            public string InvoiceCaption { get; private set; }

            #region "Constructor"
            public ValidateTaxOnRule(Csla.Core.IPropertyInfo primaryProperty, string pageContentId, string invoiceCaption, int apiErrorCode)
                : base(primaryProperty, string.Empty, invoiceCaption, apiErrorCode)
            {
                InvoiceCaption = invoiceCaption;
            }
            #endregion


            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                EngagementEntity model = (EngagementEntity)context.Target;

                string strInvoiceFormatType = model.Invoiceformatid.AlternateName;

                // The AlternateName holds the invoice format type code when it has been loaded.
                // When it is blank and an id is set, the type is read from the database instead,
                // so an unloaded format still gets checked.
                if (model.Invoiceformatid.AlternateName == string.Empty && model.Invoiceformatid.EmptyIdIsNull == false)
                {
                    strInvoiceFormatType = Albezo.BusinessServices.Engagement.CheckCommand.GetInvoiceFormatType(new Guid(model.Invoiceformatid.ToString())).ReturnInt32.ToString();
                }
                
                // Format type "1" requires TaxOnSum to be checked. Other types and a blank type
                // pass.
                if (strInvoiceFormatType == "1" && !model.TaxOnSum)
                {
                    PageContentNameValueList pageContList = PageContentNameValueList.GetStrings(new string[] { "70734", "61279" });
                    string errorMessage = pageContList.GetPageContentValue("70734", new string[] { InvoiceCaption, pageContList.GetPageContentValue("61279") });
                    context.AddErrorResult(errorMessage);

                }
            }
        }

        /// <summary>
        /// CHECK RULE - will not have Editable rule
        /// A business rule that validates that the AssociatedEngagement does not equal to the EngagementID
        /// </summary>
        private class ValidateAssociateEngagementRule : CPBusinessRule
        {

            /// <summary>
            /// The Engagement Caption
            /// </summary>
            public string EngagementCaption
            {
                get;
                private set;
            }

            #region Constructors
            public ValidateAssociateEngagementRule(Csla.Core.IPropertyInfo primaryProperty, string pageContentId, string engagementCaption, int apiErrorCode)
                : base(primaryProperty, string.Empty, engagementCaption, apiErrorCode)
            {
                EngagementCaption = engagementCaption;
                InputProperties = new List<Csla.Core.IPropertyInfo> { primaryProperty };
            }
            #endregion


            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                EngagementEntity model = (EngagementEntity)context.Target;
                #region EngagementId
                // An engagement can't be associated with itself. An empty association is skipped
                // before the cast, so DBValue is only read as a Guid when a value is set.
                if (!model.AssociatedEngagement.IsEmpty && model.EngagementId == (Guid)model.AssociatedEngagement.DBValue)
                {
                    string errorMessage = PageContentNameValueList.GetStrings(new string[] { "96238" }).GetPageContentValue("96238", EngagementCaption, EngagementCaption);
                    context.AddErrorResult(this.PrimaryProperty, errorMessage);
                }
                #endregion
            }
        }


        /// <summary>
        /// CHECK RULE
        /// A business rule check for setting Engagement Access
        /// Not Available to all - must select one or more resources
        /// Only those with access can view
        /// </summary>
        private class ValidateEngagementAccessRule : CPBusinessRule
        {
            /// <summary>
            /// The Engagement Caption
            /// </summary>
            public string EngagementCaption { get; private set; }
            /// <summary>
            /// The Resource Caption
            /// </summary>
            public string ResourceCaption { get; private set; }

            #region Constructors
            public ValidateEngagementAccessRule(Csla.Core.IPropertyInfo primaryProperty, string resourceCaption, string engagementCaption, int apiErrorCode)
                : base(primaryProperty, resourceCaption, engagementCaption, apiErrorCode)
            {
                EngagementCaption = engagementCaption;
                ResourceCaption = resourceCaption;
                InputProperties = new List<Csla.Core.IPropertyInfo> { primaryProperty };
            }
            #endregion

            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                EngagementEntity model = (EngagementEntity)context.Target;

                #region Can View
                // If the engagement isn't available to all but edit is allowed to all, at least
                // one resource must be given view access. The rule returns here, so the edit-list
                // message is never added on top of this one.
                if (!model.AvailableToAll && model.AllowEditToAll && model.EngagementAvailableTo.Count <= 0)
                {
                    string errorMessage = PageContentNameValueList.GetStrings(new string[] { "91002" }).GetPageContentValue("91002", new string[] { ResourceCaption, EngagementCaption });
                    context.AddErrorResult(this.PrimaryProperty, errorMessage);
                    return;
                }
                #endregion

                #region Can Edit
                // If either access flag is cleared, the edit list must hold at least one resource.
                // For example, AvailableToAll = false with an empty edit list fails even when
                // AllowEditToAll is true.
                if ((!model.AvailableToAll && model.EngagementAllowEditTo.Count <= 0) || (!model.AllowEditToAll && model.EngagementAllowEditTo.Count <= 0))
                {
                    string errorMessage = PageContentNameValueList.GetStrings(new string[] { "91003" }).GetPageContentValue("91003", new string[] { ResourceCaption, EngagementCaption });
                    context.AddErrorResult(this.PrimaryProperty, errorMessage);
                }
                #endregion
            }
        }

         /// <summary>
        /// CHECK RULE
        /// A business rule that validates that the WorkPerformedFor and Customer does not match.
        /// </summary>
        private class ValidateWorkPerformedRule : CPBusinessRule
        {

            /// <summary>
            /// the customer caption.
            /// </summary>
            public string CustomerCaption { get; private set; }

            #region Constructors
            public ValidateWorkPerformedRule(Csla.Core.IPropertyInfo primaryProperty, string fieldCaption, string customerCaption, int apiErrorCode)
                : base(primaryProperty, fieldCaption, customerCaption, apiErrorCode)
            {
                CustomerCaption = customerCaption;
                InputProperties = new List<Csla.Core.IPropertyInfo> { primaryProperty };
            }
            #endregion


            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                EngagementEntity model = (EngagementEntity)context.Target;

                //We need to add this check as we were getting false errors from null values.
                if ((Guid)model.WorkPerformedFor.DBValue != new Guid(NULLID))
                {
                    // We have to get the Database id for the WorkPerformedFor and Customer we can't use .Id property 
                    //As we need this for the new engagements to return the correct values.
                    int ic = ((Guid)model.WorkPerformedFor.DBValue).CompareTo((Guid)model.CustomerId.DBValue);
                    if (ic == 0)
                    {
                        //Build error message.
                        string errorMessage = PageContentNameValueList.GetStrings(new string[] { "95813" }).GetPageContentValue("95813", CustomerCaption);

                        //Add error.
                        context.AddErrorResult(this.PrimaryProperty, errorMessage);

                    }
                }
            }
        }

        /// <summary>
        /// CHECK RULE
        /// A business rule that validates an dates are valid.
        /// </summary>
        private class ValidateDateRule : CPBusinessRule
        {

            #region "Constructor"
            public ValidateDateRule(Csla.Core.IPropertyInfo primaryProperty, string fieldCaption, string fieldCaption2, int apiErrorCode)
                : base(primaryProperty, fieldCaption, string.Empty, apiErrorCode)
            {
                InputProperties = new List<Csla.Core.IPropertyInfo> { primaryProperty };
            }
            #endregion


            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                EngagementEntity model = (EngagementEntity)context.Target;

                // The dates are compared only when both are set. An effective date after the
                // contract end date is an error, and equal dates are allowed.
                if (!model.EffectiveDate.IsEmpty)
                {
                    //Check to see if we have a contract end date or not.  If not then we don't want to check it
                    //as we will get false errors.
                    if (!model.ContractEndDate.IsEmpty && model.EffectiveDate > model.ContractEndDate)
                    {
                        string errorMessage = PageContentNameValueList.GetStrings(new string[] { "62260" }).GetPageContentValue("62260");
                        context.AddErrorResult(this.PrimaryProperty, errorMessage);
                    }
                }
            }
        }


        /// <summary>
        /// CHECK RULE - will not have Editable rule
        /// A business rule that validates that the Customer is not empty and not Empty Guid
        /// if the Engagement Billable is checked.
        /// </summary>
        private class ValidateBillableRule : CPBusinessRule
        {

            #region "Constructor"
            public ValidateBillableRule(Csla.Core.IPropertyInfo primaryProperty, string fieldCaption, string fieldCaption2, int apiErrorCode)
                : base(primaryProperty, fieldCaption, string.Empty, apiErrorCode)
            {
                InputProperties = new List<Csla.Core.IPropertyInfo> { primaryProperty };
            }
            #endregion


            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                // This rule only acts when attached to MainContact. Under any other primary
                // property it does nothing.
                if (this.PrimaryProperty.Name == "MainContact")
                {
                    EngagementEntity model = (EngagementEntity)context.Target;

                    //Get field value
                    if (model.Billable)
                    {
                        // A billable engagement needs a main contact. Both an empty value and the
                        // NULLID Guid count as missing.
                        if (model.MainContact.IsEmpty || (Guid)model.MainContact.DBValue == new Guid(NULLID))
                        {
                            PageContentNameValueList pageContList = PageContentNameValueList.GetStrings(new string[] { "62305", "64002" });
                            string errorMessage = pageContList.GetPageContentValue("64002", new string[] { pageContList.GetPageContentValue("62305") });
                            context.AddErrorResult(this.PrimaryProperty, errorMessage);
                        }
                    }
                }
            }
        }


        /// <summary>
        /// CHECK RULE
        /// A business rule that validates that the number entered for a contractamount is a valid currency.
        /// </summary>
        private class ValidateContractAmountRule : CPBusinessRule
        {

            #region "Constructor"
            public ValidateContractAmountRule(Csla.Core.IPropertyInfo primaryProperty, string fieldCaption, string fieldCaption2, int apiErrorCode)
                : base(primaryProperty, fieldCaption, string.Empty, apiErrorCode)
            {
                InputProperties = new List<Csla.Core.IPropertyInfo> { primaryProperty };
            }
            #endregion


            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                EngagementEntity model = (EngagementEntity)context.Target;
                // Upper bound on the contract amount. Negative amounts are reported first and the
                // rule returns, so at most one message is added. A null amount fails both
                // comparisons and passes.
                decimal maxValue = 999999999999999999999.99m;
                if (model.ContractAmount < 0)
                {
                    string errorMessage = PageContentNameValueList.GetStrings(new string[] { "76074" }).GetPageContentValue("76074");
                    context.AddErrorResult(this.PrimaryProperty, errorMessage);
                    return;
                }
                
                if (model.ContractAmount > maxValue)
                {
                    string errorMessage = PageContentNameValueList.GetStrings(new string[] { "98117" }).GetPageContentValue("98117", maxValue.ToString());
                    context.AddErrorResult(this.PrimaryProperty, errorMessage);
                }
                
            }
        }

        /// <summary>
        /// CHECK RULE
        /// A business rule that validates that the number entered for a Invoice Maximum is a valid currency.
        /// </summary>
        private class ValidateInvoiceMaxRule : CPBusinessRule
        {
            /// <summary>
            /// the Invoice Caption
            /// </summary>
            public string InvoiceCaption { get; private set; }

            #region "Constructor"
            public ValidateInvoiceMaxRule(Csla.Core.IPropertyInfo primaryProperty, string fieldCaption, string InvoiceCaption, int apiErrorCode)
                : base(primaryProperty, fieldCaption, InvoiceCaption, apiErrorCode)
            {
                this.InvoiceCaption = InvoiceCaption;
                InputProperties = new List<Csla.Core.IPropertyInfo> { primaryProperty };


            }
            #endregion

            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                //Add check to see which property we are on.
                if (this.PrimaryProperty.Name == "MaximumAmount")
                {
                    EngagementEntity model = (EngagementEntity)context.Target;
                    decimal maxValue = 999999999999999999999.99m;

                    //Add check to see if field has been entered or not to prevent false error messages.
                    if (model.MaximumAmount == null || model.MaximumAmount < 0)
                    {
                        if (model.InvoiceMaximum)
                        {
                            string errorMessage = PageContentNameValueList.GetStrings(new string[] { "98890" }).GetPageContentValue("98890", InvoiceCaption);
                            context.AddErrorResult(this.PrimaryProperty, errorMessage);
                            return;
                        }  
                    }
                    
                    if (model.MaximumAmount < 0)
                    {
                        string errorMessage = PageContentNameValueList.GetStrings(new string[] { "62309" }).GetPageContentValue("62309",InvoiceCaption);
                        context.AddErrorResult(this.PrimaryProperty, errorMessage);
                        return;
                    }
                    
                    if (model.MaximumAmount > maxValue)
                    {

                        string errorMessage = PageContentNameValueList.GetStrings(new string[] { "98118" }).GetPageContentValue("98118", maxValue.ToString(),InvoiceCaption);
                        context.AddErrorResult(this.PrimaryProperty, errorMessage);
                    }
                }
            }
        }

        /// <summary>
        /// CHECK RULE
        /// A business rule that validates that the percent specified is not &lt;0, and not &gt;999.99 .
        /// </summary>
        private class ValidateExpencePercentRule : CPBusinessRule
        {

            #region "Constructor"
            public ValidateExpencePercentRule(Csla.Core.IPropertyInfo primaryProperty, string fieldCaption, string fieldCaption2, int apiErrorCode)
                : base(primaryProperty, fieldCaption, fieldCaption2, apiErrorCode)
            {
                InputProperties = new List<Csla.Core.IPropertyInfo> { primaryProperty };
            }
            #endregion


            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                EngagementEntity model = (EngagementEntity)context.Target;
                decimal maxValue = 999.99m;

                // Expense billing percentage must be within 0 to 999.99 inclusive, for example 150
                // is allowed and 1000 is not. A null value fails both comparisons and passes.
                if (model.ExpenseBillingPercentage < 0 || model.ExpenseBillingPercentage > maxValue)
                {
                    string errorMessage = PageContentNameValueList.GetStrings(new string[] { "90386" }).GetPageContentValue("90386", new string[] { "0", maxValue.ToString() });
                    context.AddErrorResult(this.PrimaryProperty, errorMessage);
                }

            }
        }

        /// <summary>
        /// CHECK RULE
        /// A business rule that validates that the time approver selected for a checked use 2 level approval field is not the same
        /// as the alternate time approver.
        /// </summary>
        private class ValidateTimeApproverRule : CPBusinessRule
        {

            #region "Constructor"
            public ValidateTimeApproverRule(Csla.Core.IPropertyInfo primaryProperty, string fieldCaption, string fieldCaption2, int apiErrorCode)
                : base(primaryProperty, fieldCaption, fieldCaption2, apiErrorCode)
            {
                InputProperties = new List<Csla.Core.IPropertyInfo> { primaryProperty };
            }
            #endregion


            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                EngagementEntity model = (EngagementEntity)context.Target;

                // NULLID means no approver is selected. Each check below is skipped when its
                // compared value is NULLID, so two unset approvers never count as a duplicate. All
                // four checks run, so more than one message can be added.
                if ((Guid)model.TimeApproverID.DBValue == (Guid)model.AltTimeApproverID.DBValue && (Guid)model.TimeApproverID.DBValue != new Guid(NULLID))
                {
                    string errorMessage = PageContentNameValueList.GetStrings(new string[] { "62264" }).GetPageContentValue("62264");
                    context.AddErrorResult(this.PrimaryProperty, errorMessage);
                }
                if ((Guid)model.AltTimeApproverID.DBValue == (Guid)model.DelegateTimeApproverId.DBValue && (Guid)model.DelegateTimeApproverId.DBValue != new Guid(NULLID))
                {
                    string errorMessage = PageContentNameValueList.GetStrings(new string[] { "96674" }).GetPageContentValue("96674");
                    context.AddErrorResult(this.PrimaryProperty, errorMessage);
                }
                if ((Guid)model.DelegateAltTimeApproverId.DBValue != new Guid(NULLID) && (Guid)model.DelegateAltTimeApproverId.DBValue == (Guid)model.TimeApproverID.DBValue)
                {
                    string errorMessage = PageContentNameValueList.GetStrings(new string[] { "96675" }).GetPageContentValue("96675");
                    context.AddErrorResult(this.PrimaryProperty, errorMessage);
                }
                // The time approver and the alternate must be set together or left empty together.
                // Setting only one of them is an error.
                if ((Guid)model.TimeApproverID.DBValue == new Guid(NULLID) && (Guid)model.AltTimeApproverID.DBValue != new Guid(NULLID)
                    || (Guid)model.TimeApproverID.DBValue != new Guid(NULLID) && (Guid)model.AltTimeApproverID.DBValue == new Guid(NULLID))
                {
                    string errorMessage = PageContentNameValueList.GetStrings(new string[] { "90387" }).GetPageContentValue("90387");
                    context.AddErrorResult(this.PrimaryProperty, errorMessage);
                }
            }
        }

        /// <summary>
        /// CHECK RULE
        /// A business rule that validates that the expense approver selected for a checked two level approval field is not the same
        /// as the alternate expense approver.
        /// </summary>
        private class ValidateExpenseApproverRule : CPBusinessRule
        {

            #region "Constructor"
            public ValidateExpenseApproverRule(Csla.Core.IPropertyInfo primaryProperty, string fieldCaption, string fieldCaption2, int apiErrorCode)
                : base(primaryProperty, fieldCaption, fieldCaption2, apiErrorCode)
            {
                InputProperties = new List<Csla.Core.IPropertyInfo> { primaryProperty };
            }
            #endregion


            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                EngagementEntity model = (EngagementEntity)context.Target;

                // This follows the same pattern as the time approver checks. Primary and alternate
                // can't match, alternate and delegate can't match, and the delegate alternate
                // can't match the primary.
                if ((Guid)model.ExpenseApproverId.DBValue == (Guid)model.AltExpenseApprover.DBValue && (Guid)model.ExpenseApproverId.DBValue != new Guid(NULLID))
                {
                    string errorMessage = PageContentNameValueList.GetStrings(new string[] { "62265" }).GetPageContentValue("62265");
                    context.AddErrorResult(this.PrimaryProperty, errorMessage);
                }
                if ((Guid)model.AltExpenseApprover.DBValue == (Guid)model.DelegateExpenseApproverId.DBValue && (Guid)model.DelegateExpenseApproverId.DBValue != new Guid(NULLID))
                {
                    string errorMessage = PageContentNameValueList.GetStrings(new string[] { "96676" }).GetPageContentValue("96676");
                    context.AddErrorResult(this.PrimaryProperty, errorMessage);
                }
                if ((Guid)model.DelegateAltExpenseApproverId.DBValue != new Guid(NULLID) && (Guid)model.DelegateAltExpenseApproverId.DBValue == (Guid)model.ExpenseApproverId.DBValue)
                {
                    string errorMessage = PageContentNameValueList.GetStrings(new string[] { "96677" }).GetPageContentValue("96677");
                    context.AddErrorResult(this.PrimaryProperty, errorMessage);
                }
                // The expense approver and the alternate must both be set or both be NULLID.
                if ((Guid)model.ExpenseApproverId.DBValue == new Guid(NULLID) && (Guid)model.AltExpenseApprover.DBValue != new Guid(NULLID)
                    || (Guid)model.ExpenseApproverId.DBValue != new Guid(NULLID) && (Guid)model.AltExpenseApprover.DBValue == new Guid(NULLID))
                {
                    string errorMessage = PageContentNameValueList.GetStrings(new string[] { "90388" }).GetPageContentValue("90388");
                    context.AddErrorResult(this.PrimaryProperty, errorMessage);
                }
            }
        }

        /// <summary>
        /// CHECK RULE
        /// A business rule that validates that the second level approver is not empty when the use 2 level approvals field is checked.
        /// </summary>
        private class ValidateSecondLevelApproverRule : CPBusinessRule
        {

            #region "Constructor"
            public ValidateSecondLevelApproverRule(Csla.Core.IPropertyInfo primaryProperty, string fieldCaption, string fieldCaption2, int apiErrorCode)
                : base(primaryProperty, fieldCaption, fieldCaption2, apiErrorCode)
            {
                InputProperties = new List<Csla.Core.IPropertyInfo> { primaryProperty };
            }
            #endregion

            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                //Check to see which property we are on.
                if (this.PrimaryProperty.Name == "SecondLevelApprover") 
                {


                    EngagementEntity model = (EngagementEntity)context.Target;
                    if (model.UseTwoLevelApproval || model.UseTwoLevelOnContractOverage || model.UseTwoLevelOnWOffs)
                    {
                        if (model.SecondLevelApprover.IsEmpty)
                        {
                            PageContentNameValueList pageContList = PageContentNameValueList.GetStrings(new string[] { "62312", "64002" });
                            string errorMessage = pageContList.GetPageContentValue("64002", new string[] { pageContList.GetPageContentValue("62312") });
                            context.AddErrorResult(this.PrimaryProperty, errorMessage);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// CHECK RULE
        /// A business rule that validates that second level approver is not the same as the Engagement Manager.
        /// </summary>
        private class ValidateSecondLevelApproverWithManagerRule : CPBusinessRule
        {

            #region "Constructor"
            public ValidateSecondLevelApproverWithManagerRule(Csla.Core.IPropertyInfo primaryProperty, string fieldCaption, string fieldCaption2, int apiErrorCode)
                : base(primaryProperty, fieldCaption, fieldCaption2, apiErrorCode)
            {
                InputProperties = new List<Csla.Core.IPropertyInfo> { primaryProperty };
            }
            #endregion


            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                EngagementEntity model = (EngagementEntity)context.Target;

                // Both ids must be present before the casts. A second level approver equal to the
                // billing manager is rejected.
                if (!model.SecondLevelApprover.IsEmpty && !model.BillingManagerId.IsEmpty && (Guid)model.SecondLevelApprover.DBValue == (Guid)model.BillingManagerId.DBValue)
                {
                    string errorMessage = PageContentNameValueList.GetStrings(new string[] { "62301" }).GetPageContentValue("62301");
                    context.AddErrorResult(this.PrimaryProperty, errorMessage);

                }
            }
        }

        /// <summary>
        /// CHECK RULE
        /// A business rule that validates that contract amount is not empty when we are using 2 level approval when contract amount is exceeded.
        /// </summary>
        private class ValidateContractAmountOverageRule : CPBusinessRule
        {

            #region "Constructor"
            public ValidateContractAmountOverageRule(Csla.Core.IPropertyInfo primaryProperty, string fieldCaption, string fieldCaption2, int apiErrorCode)
                : base(primaryProperty, fieldCaption, string.Empty, apiErrorCode)
            {
                InputProperties = new List<Csla.Core.IPropertyInfo> { primaryProperty };
            }
            #endregion


            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                EngagementEntity model = (EngagementEntity)context.Target;

                if (model.UseTwoLevelOnContractOverage)
                {
                    // Two-level approval on contract overage needs a contract amount to measure
                    // against, so a null amount is an error. Zero is accepted here. The message is
                    // added both at object level and against the property.
                    if (!model.ContractAmount.HasValue)
                    {
                        PageContentNameValueList pageContList = PageContentNameValueList.GetStrings(new string[] { "64002", "76074" });
                        string errorMessage = pageContList.GetPageContentValue("64002", new string[] { pageContList.GetPageContentValue("76074") });
                        context.AddErrorResult(errorMessage);
                        context.AddErrorResult(this.PrimaryProperty, errorMessage);
                    }

                }
            }
        }

        private class ValidateFedAuditRule : CPBusinessRule
        {
            public string InvoiceCaption { get; private set; }

            public ValidateFedAuditRule(Csla.Core.IPropertyInfo primaryProperty, string fieldCaption, string InvoiceCaption, int apiErrorCode)
                : base(primaryProperty, fieldCaption, InvoiceCaption, apiErrorCode)
            {
                InputProperties = new List<Csla.Core.IPropertyInfo> { primaryProperty };
                this.InvoiceCaption = InvoiceCaption;
            }

            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                EngagementEntity model = (EngagementEntity)context.Target;

                if (model.FedAudit)
                {
                    // For a fed audit engagement, invoice comments are required. Null and "" both
                    // count as missing, but whitespace passes.
                    if (model.InvoiceComments == null || model.InvoiceComments == "")
                    {
                        string strErrorMessage = Albezo.CommonServices.BO.Globalization.PageContentNameValueList.GetStrings(new string[] { "93384" }).GetPageContentValue("93384", InvoiceCaption);
                        context.AddErrorResult(this.PrimaryProperty, strErrorMessage);
                    }
                }
            }
        }

        private class ValidateTotRevRule : CPBusinessRule
        {
            public ValidateTotRevRule(Csla.Core.IPropertyInfo primaryProperty, string fieldCaption, string InvoiceCaption, int apiErrorCode)
                : base(primaryProperty, fieldCaption, InvoiceCaption, apiErrorCode)
            {
                InputProperties = new List<Csla.Core.IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                EngagementEntity model = (EngagementEntity)context.Target;

                // These bounds are wider than the contract and invoice maximum limit of
                // 999999999999999999999.99.
                decimal maxValue = 99999999999999999999999.99m;
                decimal minValue = -99999999999999999999999.99m;
                
                // These checks only apply when RROn is set. TotRev is then required and must lie
                // within plus or minus the bounds above. Each failure returns, so only one message
                // is added.
                if (model.RROn)
                {
                    if (model.TotRev == null)
                    {
                        string errorMessage = PageContentNameValueList.GetStrings(new string[] { "93198" }).GetPageContentValue("93198");
                        context.AddErrorResult(this.PrimaryProperty, errorMessage);
                        return;
                    }
                    
                    if(model.TotRev > maxValue)
                    {
                        string errorMessage = PageContentNameValueList.GetStrings(new string[] { "98126" }).GetPageContentValue("98126",maxValue.ToString());
                        context.AddErrorResult(this.PrimaryProperty, errorMessage);
                        return;
                    }
                    
                    if(model.TotRev < minValue)
                    {
                        PageContentNameValueList pageContList = PageContentNameValueList.GetStrings(new string[] { "60059", "86634" });
                        string errorMessage = pageContList.GetPageContentValue("60059", pageContList.GetPageContentValue("86634"), minValue.ToString());
                        context.AddErrorResult(this.PrimaryProperty, errorMessage);
                    }
                }
            }
        }

        /// <summary>
        /// CHECK RULE
        /// A business rule that validates that the High Markup percentage doesn't exceed the Low Markup percentage
        /// </summary>
        private partial class ValidateLMRule : CPBusinessRule
        {
            public ValidateLMRule(Csla.Core.IPropertyInfo primaryProperty, string fieldCaption, string InvoiceCaption, int apiErrorCode)
                : base(primaryProperty, fieldCaption, InvoiceCaption, apiErrorCode)
            {
                InputProperties = new List<Csla.Core.IPropertyInfo> { primaryProperty };
            }
        }

    }
}
