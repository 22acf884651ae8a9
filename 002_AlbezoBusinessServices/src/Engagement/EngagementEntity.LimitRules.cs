/*
 * Nested CSLA business rules for the engagement entity: each rule casts the rule context target to
 * EngagementEntity, checks its property values or asks CheckCommand about related records, and
 * reports a failure by loading localized text through PageContentNameValueList and adding an error
 * result. The rules keep no state between runs other than captions captured in their constructors.
 * Within one Execute call the checks add errors independently, so one run can report several
 * messages. Range rules cover Lm, Rraf, ExpenseMinimum and OvertimePercentage; the limit rules
 * require a Reject or Warn flag and its limit value to be set together; further rules guard
 * deletion, Fed Audit edits and the Final status.
 */
using System;
using System.Collections.Generic;
using Albezo;
using Albezo.CommonServices;
using System.Data;
using System.Data.Common;
using System.Transactions;
using Csla;
using Csla.Core;
using Csla.Rules;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.DataAccess;
using System.Data.SqlTypes;
using Albezo.CommonServices.Security;
using Albezo.CommonServices.Shared.CommandObjects;
using FluentValidation;
using Albezo.CommonServices.Shared;
using TEntity = Albezo.BusinessServices.Engagement.EngagementEntity;


namespace Albezo.BusinessServices.Engagement
{
    /// <summary>
    /// Provides an entity class to manage the properties and behaviors for <see cref="EngagementEntity"/> objects.
    /// </summary>
    public partial class EngagementEntity : CPBusinessBase<EngagementEntity>, IChangeTracking, IPropertyTracking, IMetadata
    {

        private partial class ValidateLMRule : CPBusinessRule
        {
            /// <summary>
            /// Checks Lm only when RROn is true: a missing Lm and an out-of-range Lm report
            /// different messages, and the two conditions cannot both hold for one value.
            /// </summary>
            protected override void Execute(IRuleContext context)
            {
                EngagementEntity target = (EngagementEntity)context.Target;
                // The upper bound is inclusive, so Lm = 1000 passes, Lm = 1000.01 fails, and Lm =
                // -0.5 fails against the lower bound of 0.
                decimal MaxLm = 1000m;

                if (target.RROn && target.Lm == null)
                {
                    string PCValue = Albezo.CommonServices.BO.Globalization.PageContentNameValueList.GetStrings("90453").GetPageContentValue("90453");
                    context.AddErrorResult(this.PrimaryProperty, PCValue);
                }
                // The null test comes before the comparisons so that a missing value reports only
                // the earlier message. For example, Lm = 1500 adds entry 90450 with the arguments
                // "0" and "1000".
                if (target.RROn && target.Lm != null && (target.Lm < 0 || target.Lm > MaxLm))
                {
                    string PCValue = Albezo.CommonServices.BO.Globalization.PageContentNameValueList.GetStrings("90450").GetPageContentValue("90450", 0.ToString(), MaxLm.ToString());
                    context.AddErrorResult(this.PrimaryProperty, PCValue);
                }
            }
        }

        /// <summary>
        /// Validates Rraf while RROn is true, and only when Rraf has a value; a null Rraf raises
        /// nothing here.
        /// </summary>
        private class ValidateRRAFRule : CPBusinessRule
        {
            public ValidateRRAFRule(IPropertyInfo primaryProperty, string fieldCaption, string InvoiceCaption, int apiErrorCode)
                : base(primaryProperty, fieldCaption, InvoiceCaption, apiErrorCode)
            {
                // Lists the primary property as the rule's input, following the CSLA pattern,
                // though Execute reads the value straight from the target.
                base.InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                EngagementEntity target = (EngagementEntity)context.Target;
                // Accepted range is 1 to 100 inclusive. Rraf = 1 and Rraf = 100 pass; Rraf = 0.5
                // fails the range check only.
                decimal MinRraf = 1m;
                decimal MaxRaff = 100m;

                // Zero also falls below MinRraf, so Rraf = 0 adds two errors to the same property:
                // entry 90452 from this check and entry 90239 from the range check below.
                if (target.RROn && target.Rraf != null && target.Rraf == 0)
                {
                    string PCValue = Albezo.CommonServices.BO.Globalization.PageContentNameValueList.GetStrings("90452").GetPageContentValue("90452");
                    context.AddErrorResult(this.PrimaryProperty, PCValue);
                }
                if (target.RROn && target.Rraf != null && (target.Rraf < MinRraf || target.Rraf > MaxRaff))
                {
                    // The bounds are passed as text; 1m and 100m format as "1" and "100", so those
                    // are the arguments for entry 90239.
                    string PCValue = Albezo.CommonServices.BO.Globalization.PageContentNameValueList.GetStrings("90239").GetPageContentValue("90239", MinRraf.ToString(), MaxRaff.ToString());
                    context.AddErrorResult(this.PrimaryProperty, PCValue);
                }


            }

        }

        /// <summary>
        /// Checks that ExpenseMinimum lies between zero and the large decimal bound, whatever the
        /// engagement's other flags.
        /// </summary>
        private class ValidateExpenseExcceedRule : CPBusinessRule
        {
            public ValidateExpenseExcceedRule(IPropertyInfo primaryProperty, string fieldCaption, string fieldCaption2, int apiErrorCode)
                : base(primaryProperty, fieldCaption, fieldCaption2, apiErrorCode)
            {
                base.InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                EngagementEntity target = (EngagementEntity)context.Target;
                // Despite the name, this constant is the upper bound of the accepted range; any
                // value above it, or any negative value, adds entry 90912, which takes no format
                // arguments.
                decimal MinExpenseExceed = 99999999999999999.99m;


                if (target.ExpenseMinimum < 0 || target.ExpenseMinimum > MinExpenseExceed)
                {
                    string PCValue = Albezo.CommonServices.BO.Globalization.PageContentNameValueList.GetStrings("90912").GetPageContentValue("90912");
                    context.AddErrorResult(this.PrimaryProperty, PCValue);
                }
            }
        }

        /// <summary>
        /// Checks OvertimePercentage only when overtime is on and the billing type value does not
        /// contain the letter "D".
        /// </summary>
        private class ValidateOTPercentRule : CPBusinessRule
        {
            public ValidateOTPercentRule(IPropertyInfo primaryProperty, string fieldCaption, string fieldCaption2, int apiErrorCode)
                : base(primaryProperty, fieldCaption, fieldCaption2, apiErrorCode)
            {
                base.InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                EngagementEntity target = (EngagementEntity)context.Target;
                // The upper bound is exclusive here, unlike in the Lm rule: 999.99 passes, while
                // 1000 fails along with any negative value.
                decimal MaxOTPercent = 1000m;

                // IndexOf("D") is an ordinal, case-sensitive search in the text form of DBValue,
                // so a value containing a lowercase "d" still has the percentage checked.
                if (target.BillingType.DBValue.ToString().IndexOf("D") < 0 && target.Overtime)
                {
                    if (target.OvertimePercentage < 0 || target.OvertimePercentage >= MaxOTPercent)
                    {
                        // The message gets the arguments "0" and "1000", which describe the range
                        // enforced by the check above.
                        string PCValue = Albezo.CommonServices.BO.Globalization.PageContentNameValueList.GetStrings("91627").GetPageContentValue("91627", 0.ToString(), MaxOTPercent.ToString());
                        context.AddErrorResult(this.PrimaryProperty, PCValue);
                    }
                }
            }
        }

        #region Validation rules

        #region Validate Delete Rule

        /// <summary>
        /// Runs only when the engagement is marked Deleted, and collects every reason the delete
        /// cannot go ahead instead of stopping at the first one, so the user sees all blocking
        /// conditions at once.
        /// </summary>
        private class ValidateDeleteRule : CPBusinessRule
        {
            /// <summary>
            /// Captions are stored at construction and inserted into the delete messages; they are
            /// not read from the target.
            /// </summary>
            public string EngagementCaption { get; private set; }
            public string InvoiceCaption { get; private set; }
            public string ProductCaption { get; private set; }

            /// <summary>
            /// The base constructor receives invoiceCaption before engagementCaption, the same
            /// order as this constructor's parameters.
            /// </summary>
            public ValidateDeleteRule(IPropertyInfo primaryProperty, string invoiceCaption, string engagementCaption, int apiErrorCode)
                : base(primaryProperty, invoiceCaption, engagementCaption, apiErrorCode)
            {
                EngagementCaption = engagementCaption;
                InvoiceCaption = invoiceCaption;
                // The product caption is looked up once, when the rule is constructed, and is
                // reused for each later run of this rule instance.
                ProductCaption = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Product").Description;
                base.InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                EngagementEntity target = (EngagementEntity)context.Target;

                // Each block below queries CheckCommand separately, so a single delete attempt can
                // make several lookups and add several errors.
                if (target.Deleted)
                {
                    string translatedMessage;

                    //Engagement section
                    if (!CheckCommand.HasFeature(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), "DE").Found)
                    {
                        translatedMessage = Albezo.CommonServices.BO.Globalization.PageContentNameValueList.GetStrings("91307").GetPageContentValue("91307", EngagementCaption);
                        context.AddErrorResult(this.PrimaryProperty, translatedMessage);
                    }

                    //Engagement Has Split Billing section
                    if (target.SplitBilling)
                    {
                        translatedMessage = Albezo.CommonServices.BO.Globalization.PageContentNameValueList.GetStrings("96237").GetPageContentValue("96237", EngagementCaption);
                        context.AddErrorResult(this.PrimaryProperty, translatedMessage);
                    }

                    //Has Active Projects
                    if (CheckCommand.HasActiveProject(target.EngagementId, 3).Found)
                    {
                        translatedMessage = Albezo.CommonServices.BO.Globalization.PageContentNameValueList.GetStrings("91309").GetPageContentValue("91309", EngagementCaption);
                        context.AddErrorResult(this.PrimaryProperty, translatedMessage);
                    }

                    //Has Budget
                    if (CheckCommand.HasBudget(target.EngagementId, 1).Found)
                    {
                        translatedMessage = Albezo.CommonServices.BO.Globalization.PageContentNameValueList.GetStrings("96671").GetPageContentValue("96671", EngagementCaption);
                        context.AddErrorResult(this.PrimaryProperty, translatedMessage);
                    }

                    //Has Non Committed Credit note
                    if (CheckCommand.HasNonCommittedCreditNote(target.EngagementId).Found)
                    {
                        // Entry 96719 takes two arguments, the invoice caption and then the
                        // engagement caption, in that order.
                        translatedMessage = Albezo.CommonServices.BO.Globalization.PageContentNameValueList.GetStrings("96719").GetPageContentValue("96719", InvoiceCaption, EngagementCaption);
                        context.AddErrorResult(this.PrimaryProperty, translatedMessage);
                    }

                    //Engagement Has Billable Item section
                    if (CheckCommand.HasBillableItem(target.EngagementId).Found)
                    {
                        translatedMessage = Albezo.CommonServices.BO.Globalization.PageContentNameValueList.GetStrings("78201").GetPageContentValue("78201", EngagementCaption);
                        context.AddErrorResult(this.PrimaryProperty, translatedMessage);
                    }

                    // Three feature checks for the same user decide which group of revenue checks
                    // applies; holding any one of them is enough.
                    CheckCommand credit = CheckCommand.HasFeature(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), "URR");
                    CheckCommand timeRR = CheckCommand.HasFeature(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), "TRR");
                    CheckCommand fixedFee = CheckCommand.HasFeature(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), "FRR");

                    // With any of the three features, the revenue checks use entry 90449 and look
                    // for recognized fixed fees and recognized products; each match adds its own
                    // error, so the same message can appear up to three times.
                    if (credit.Found || timeRR.Found || fixedFee.Found)
                    {
                        //Engagement RevRec or RevTent has a value
                        if ((target.RevRec.HasValue || target.RevTent.HasValue))
                        {
                            translatedMessage = Albezo.CommonServices.BO.Globalization.PageContentNameValueList.GetStrings("90449").GetPageContentValue("90449", EngagementCaption);
                            context.AddErrorResult(this.PrimaryProperty, translatedMessage);
                        }

                        if (CheckCommand.HasRecognizedFixedFees(target.EngagementId).Found)
                        {
                            translatedMessage = Albezo.CommonServices.BO.Globalization.PageContentNameValueList.GetStrings("90449").GetPageContentValue("90449", EngagementCaption);
                            context.AddErrorResult(this.PrimaryProperty, translatedMessage);
                        }

                        if (CheckCommand.HasRecognizedProducts(target.EngagementId).Found)
                        {
                            translatedMessage = Albezo.CommonServices.BO.Globalization.PageContentNameValueList.GetStrings("90449").GetPageContentValue("90449", EngagementCaption);
                            context.AddErrorResult(this.PrimaryProperty, translatedMessage);
                        }
                    }
                    else
                    {
                        if ((target.RevRec.HasValue || target.RevTent.HasValue))
                        {
                            translatedMessage = Albezo.CommonServices.BO.Globalization.PageContentNameValueList.GetStrings("91311").GetPageContentValue("91311", EngagementCaption);
                            context.AddErrorResult(this.PrimaryProperty, translatedMessage);
                        }

                        // Both commands run before the test, so both queries are made even when
                        // the first one already finds a record.
                        CheckCommand revFixedFees = CheckCommand.HasRevFixedFees(target.EngagementId);
                        CheckCommand revProducts = CheckCommand.HasRevProducts(target.EngagementId);

                        // A single error is added if either query finds a record, so this pair
                        // adds at most one message.
                        if (revFixedFees.Found || revProducts.Found)
                        {
                            translatedMessage = Albezo.CommonServices.BO.Globalization.PageContentNameValueList.GetStrings("91311").GetPageContentValue("91311", EngagementCaption);
                            context.AddErrorResult(this.PrimaryProperty, translatedMessage);
                        }
                    }

                    // The billed fixed fee and invoiced product checks run whichever revenue
                    // branch was taken above.
                    if (CheckCommand.HasBilledFixedFees(target.EngagementId).Found)
                    {
                        translatedMessage = Albezo.CommonServices.BO.Globalization.PageContentNameValueList.GetStrings("90454").GetPageContentValue("90454", EngagementCaption);
                        context.AddErrorResult(this.PrimaryProperty, translatedMessage);
                    }

                    if (CheckCommand.HasInvoicedProducts(target.EngagementId).Found)
                    {
                        // Entry 90448 takes the product caption captured in the constructor, then
                        // the engagement caption.
                        translatedMessage = Albezo.CommonServices.BO.Globalization.PageContentNameValueList.GetStrings("90448").GetPageContentValue("90448", ProductCaption, EngagementCaption);
                        context.AddErrorResult(this.PrimaryProperty, translatedMessage);
                    }
                }
            }
        }

        #endregion Validate Delete Rule

        #region Validate Updates For Fed Audit

        /// <summary>
        /// Fed Audit Engagement include validated updates
        /// new Engagements and already bound Fed Audit Engagements - validation will be skipped
        /// </summary>
        private class ValidateUpdatesFoFedAudit : CPBusinessRule
        {
            /// <summary>
            /// Holds the caption inserted into the Fed Audit error message.
            /// </summary>
            public string EngagementCaption { get; private set; }

            /// <summary>
            /// No input properties are assigned here, unlike most other rules in this class.
            /// </summary>
            public ValidateUpdatesFoFedAudit(IPropertyInfo primaryProperty, string fieldCaption, string engagementCaption, int apiErrorCode)
                : base(primaryProperty, fieldCaption, engagementCaption, apiErrorCode)
            {
                EngagementCaption = engagementCaption;
            }

            /// <summary>
            /// Ensure Fed Audit engagements only can be updated in certain fields
            /// </summary>
            protected override void Execute(IRuleContext context)
            {
                // New engagements are skipped entirely, and Updates must be null or empty for the
                // comparison to run; any non-empty Updates value also skips it.
                EngagementEntity target = (EngagementEntity)context.Target;
                if (target.FedAudit && !target.IsNew)
                {
                    if ((target.Updates == null) || (target.Updates == string.Empty))
                    {

                        // Compares each tracked field's original value with its current value, and
                        // the rule returns only if every one is unchanged; any difference reaches
                        // the error below. Nullable comparisons treat null against null as equal.
                        if ((decimal?)target.OriginalValues["ContractAmount"].Value == target.ContractAmount &&
                            ((string)target.OriginalValues["ContractNumber"].Value).Equals(target.ContractNumber))
                        {
                            // ContractType counts as unchanged either when the current value is
                            // empty and the original id text equals NULLID, or when the original
                            // id equals the current DBValue.
                            if (((target.ContractType.IsEmpty && ((IdentityField<Guid?>)target.OriginalValues["ContractType"].Value).Id.ToString() == EngagementEntity.NULLID) ||
                                (((IdentityField<Guid?>)target.OriginalValues["ContractType"].Value).Id.Equals(target.ContractType.DBValue))) &&
                                ((SmartDate)target.OriginalValues["EffectiveDate"].Value == target.EffectiveDate) &&
                                ((SmartDate)target.OriginalValues["ContractEndDate"].Value == target.ContractEndDate) &&
                                (int?)target.OriginalValues["UseAddress"].Value == target.UseAddress &&
                                (((IdentityField<Guid?>)target.OriginalValues["MainContact"].Value).Id.Equals(target.MainContact.DBValue)))
                            {
                                // All tracked fields match their original values, so no error is
                                // raised.
                                return;
                            }
                        }
                        string translatedMessage = Albezo.CommonServices.BO.Globalization.PageContentNameValueList.GetStrings("73323").GetPageContentValue("73323", EngagementCaption);
                        // This overload takes no property argument, unlike the range and limit
                        // rules that pass PrimaryProperty explicitly.
                        context.AddErrorResult(translatedMessage);
                    }
                }
            }
        }

        #endregion Validate Updates For Fed Audit

        #region Validate Status

        private class ValidateEngagementStatus : CPBusinessRule
        {
            /// <summary>
            /// This caption is not set in the constructor shown and is not used by Execute.
            /// </summary>
            public string EngagementCaption { get; private set; }

            public ValidateEngagementStatus(IPropertyInfo primaryProperty, string fieldCaption, string engagementCaption, int apiErrorCode)
                : base(primaryProperty, fieldCaption, engagementCaption, apiErrorCode)
            {
                base.InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            /// <summary>
            /// Ensure engagement status cannot be changed to Final when any associayed Project is Locked
            /// </summary>
            protected override void Execute(IRuleContext context)
            {
                // The status check uses an ordinal, case-insensitive compare, so a status id of
                // "f" is treated the same as "F".
                EngagementEntity target = (EngagementEntity)context.Target;
                if (string.Compare(target.EngagementStatus.Id, "F", StringComparison.OrdinalIgnoreCase) == 0)
                {
                    // Only reaches the database when the status is F; for any other status the
                    // rule adds nothing.
                    CheckCommand result = CheckCommand.IsAnyActiveProjectLocked(target.EngagementId);
                    if (result.Found == true)
                    {
                        string translatedMessage = Albezo.CommonServices.BO.Globalization.PageContentNameValueList.GetStrings("72146").GetPageContentValue("72146");
                        // Entry 72146 is loaded without arguments and added through the overload
                        // that takes no property.
                        context.AddErrorResult(translatedMessage);
                    }
                }
            }
        }

        #endregion Validate Status

        #region Validate Limit Rules

        /// <summary>
        /// Requires the limit and its flags to agree. If RejectAllItemsAmount or WarnAllItemsAmount
        /// is set, AllItemsAmountLimit must have a value. If neither flag is set, the limit must be
        /// empty.
        /// </summary>
        private class ValidateAllItemsAmountLimit : CPBusinessRule
        {
            public ValidateAllItemsAmountLimit(IPropertyInfo primaryProperty, string pageContent, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContent, fieldCaption, apiErrorCode)
            {
                base.InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                EngagementEntity target = (EngagementEntity)context.Target;

                // Example: Warn on with no limit adds entry 60055 with one argument; both flags
                // off with a limit of 500 adds entry 71853 with three arguments. A flag set
                // together with a limit, or no flags and no limit, passes.
                if (target.RejectAllItemsAmount || target.WarnAllItemsAmount)
                {
                    if (!target.AllItemsAmountLimit.HasValue)
                    {
                        // Both entries are fetched in one GetStrings call; the text of entry 71852
                        // is formatted into entry 60055 as its single argument.
                        PageContentNameValueList pcList = PageContentNameValueList.GetStrings(new string[] { "60055", "71852" });
                        string translatedMessage = pcList.GetPageContentValue("60055", new string[] { pcList.GetPageContentValue("71852") });
                        context.AddErrorResult(this.PrimaryProperty, translatedMessage);
                        // This return is the last step on this path, so removing it would not
                        // change the outcome.
                        return;
                    }
                }
                else if (target.AllItemsAmountLimit.HasValue)
                {
                    // Entry 71853 takes three arguments: the text for the limit field followed by
                    // the texts for the two flags, here 71852, 71814 and 71825.
                    PageContentNameValueList pcList = PageContentNameValueList.GetStrings(new string[] { "71853", "71852", "71814", "71825" });
                    string translatedMessage = pcList.GetPageContentValue("71853", new string[] { pcList.GetPageContentValue("71852"), pcList.GetPageContentValue("71814"), pcList.GetPageContentValue("71825") });
                    context.AddErrorResult(this.PrimaryProperty, translatedMessage);
                }
            }
        }

        /// <summary>
        /// Same flag-and-limit agreement as the all-items rule, applied to RejectTimeAmount,
        /// WarnTimeAmount and TimeAmountLimit.
        /// </summary>
        private class ValidateTimeAmountLimit : CPBusinessRule
        {
            public ValidateTimeAmountLimit(IPropertyInfo primaryProperty, string pageContent, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContent, fieldCaption, apiErrorCode)
            {
                base.InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                EngagementEntity target = (EngagementEntity)context.Target;

                if (target.RejectTimeAmount || target.WarnTimeAmount)
                {
                    if (!target.TimeAmountLimit.HasValue)
                    {
                        // Entry 71842 fills the single argument of entry 60055.
                        PageContentNameValueList pcList = PageContentNameValueList.GetStrings(new string[] { "60055", "71842" });
                        string translatedMessage = pcList.GetPageContentValue("60055", new string[] { pcList.GetPageContentValue("71842") });
                        context.AddErrorResult(this.PrimaryProperty, translatedMessage);
                        return;
                    }
                }
                else if (target.TimeAmountLimit.HasValue)
                {
                    // Arguments for entry 71853 are entries 71842, 71804 and 71815, in that order.
                    PageContentNameValueList pcList = PageContentNameValueList.GetStrings(new string[] { "71853", "71842", "71804", "71815" });
                    string translatedMessage = pcList.GetPageContentValue("71853", new string[] { pcList.GetPageContentValue("71842"), pcList.GetPageContentValue("71804"), pcList.GetPageContentValue("71815") });
                    context.AddErrorResult(this.PrimaryProperty, translatedMessage);
                }
            }
        }

        /// <summary>
        /// Same flag-and-limit agreement, applied to RejectRequestTimeAmount, WarnRequestTimeAmount
        /// and RequestTimeAmountLimit.
        /// </summary>
        private class ValidateRequestTimeAmountLimit : CPBusinessRule
        {
            public ValidateRequestTimeAmountLimit(IPropertyInfo primaryProperty, string pageContent, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContent, fieldCaption, apiErrorCode)
            {
                base.InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                EngagementEntity target = (EngagementEntity)context.Target;

                if (target.RejectRequestTimeAmount || target.WarnRequestTimeAmount)
                {
                    if (!target.RequestTimeAmountLimit.HasValue)
                    {
                        // Entry 71844 fills the single argument of entry 60055.
                        PageContentNameValueList pcList = PageContentNameValueList.GetStrings(new string[] { "60055", "71844" });
                        string translatedMessage = pcList.GetPageContentValue("60055", new string[] { pcList.GetPageContentValue("71844") });
                        context.AddErrorResult(this.PrimaryProperty, translatedMessage);
                        return;
                    }
                }
                else if (target.RequestTimeAmountLimit.HasValue)
                {
                    // Arguments for entry 71853 are entries 71844, 71806 and 71817.
                    PageContentNameValueList pcList = PageContentNameValueList.GetStrings(new string[] { "71853", "71844", "71806", "71817" });
                    string translatedMessage = pcList.GetPageContentValue("71853", new string[] { pcList.GetPageContentValue("71844"), pcList.GetPageContentValue("71806"), pcList.GetPageContentValue("71817") });
                    context.AddErrorResult(this.PrimaryProperty, translatedMessage);
                }
            }
        }

        /// <summary>
        /// Same flag-and-limit agreement, applied to RejectProductAmount, WarnProductAmount and
        /// ProductAmountLimit.
        /// </summary>
        private class ValidateProductAmountLimit : CPBusinessRule
        {
            public ValidateProductAmountLimit(IPropertyInfo primaryProperty, string pageContent, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContent, fieldCaption, apiErrorCode)
            {
                base.InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                EngagementEntity target = (EngagementEntity)context.Target;

                if (target.RejectProductAmount || target.WarnProductAmount)
                {
                    if (!target.ProductAmountLimit.HasValue)
                    {
                        PageContentNameValueList pcList = PageContentNameValueList.GetStrings(new string[] { "60055", "71846" });
                        // Formatting is nested: the plural product caption fills entry 71846, and
                        // that result fills entry 60055. The caption is looked up on every failing
                        // run.
                        string translatedMessage = pcList.GetPageContentValue("60055", new string[] { pcList.GetPageContentValue("71846", new string[] { GetDescriptionCommand.GetCaptionDescription("PluralTitle", "Product").Description }) });
                        context.AddErrorResult(this.PrimaryProperty, translatedMessage);
                        return;
                    }
                }
                else if (target.ProductAmountLimit.HasValue)
                {
                    PageContentNameValueList pcList = PageContentNameValueList.GetStrings(new string[] { "71853", "71846", "71808", "71819" });
                    // The first argument of entry 71853 is entry 71846 formatted with the plural
                    // product caption; entries 71808 and 71819 follow.
                    string translatedMessage = pcList.GetPageContentValue("71853", new string[] { pcList.GetPageContentValue("71846", new string[] { GetDescriptionCommand.GetCaptionDescription("PluralTitle", "Product").Description }), pcList.GetPageContentValue("71808"), pcList.GetPageContentValue("71819") });
                    context.AddErrorResult(this.PrimaryProperty, translatedMessage);
                }
            }
        }

        /// <summary>
        /// Same flag-and-limit agreement, applied to RejectExpenseAmount, WarnExpenseAmount and
        /// ExpenseAmountLimit.
        /// </summary>
        private class ValidateExpenseAmountLimit : CPBusinessRule
        {
            public ValidateExpenseAmountLimit(IPropertyInfo primaryProperty, string pageContent, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContent, fieldCaption, apiErrorCode)
            {
                base.InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                EngagementEntity target = (EngagementEntity)context.Target;

                if (target.RejectExpenseAmount || target.WarnExpenseAmount)
                {
                    if (!target.ExpenseAmountLimit.HasValue)
                    {
                        // Entry 71848 fills the single argument of entry 60055.
                        PageContentNameValueList pcList = PageContentNameValueList.GetStrings(new string[] { "60055", "71848" });
                        string translatedMessage = pcList.GetPageContentValue("60055", new string[] { pcList.GetPageContentValue("71848") });
                        context.AddErrorResult(this.PrimaryProperty, translatedMessage);
                        return;
                    }
                }
                else if (target.ExpenseAmountLimit.HasValue)
                {
                    // Arguments for entry 71853 are entries 71848, 71810 and 71821.
                    PageContentNameValueList pcList = PageContentNameValueList.GetStrings(new string[] { "71853", "71848", "71810", "71821" });
                    string translatedMessage = pcList.GetPageContentValue("71853", new string[] { pcList.GetPageContentValue("71848"), pcList.GetPageContentValue("71810"), pcList.GetPageContentValue("71821") });
                    context.AddErrorResult(this.PrimaryProperty, translatedMessage);
                }
            }
        }

        /// <summary>
        /// Same flag-and-limit agreement, applied to RejectFixedFeeAmount, WarnFixedFeeAmount and
        /// FixedFeeAmountLimit.
        /// </summary>
        private class ValidateFixedFeeAmountLimit : CPBusinessRule
        {
            public ValidateFixedFeeAmountLimit(IPropertyInfo primaryProperty, string pageContent, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContent, fieldCaption, apiErrorCode)
            {
                base.InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                EngagementEntity target = (EngagementEntity)context.Target;

                if (target.RejectFixedFeeAmount || target.WarnFixedFeeAmount)
                {
                    if (!target.FixedFeeAmountLimit.HasValue)
                    {
                        // Entry 71850 fills the single argument of entry 60055.
                        PageContentNameValueList pcList = PageContentNameValueList.GetStrings(new string[] { "60055", "71850" });
                        string translatedMessage = pcList.GetPageContentValue("60055", new string[] { pcList.GetPageContentValue("71850") });
                        context.AddErrorResult(this.PrimaryProperty, translatedMessage);
                        return;
                    }
                }
                else if (target.FixedFeeAmountLimit.HasValue)
                {
                    // Arguments for entry 71853 are entries 71850, 71812 and 71823.
                    PageContentNameValueList pcList = PageContentNameValueList.GetStrings(new string[] { "71853", "71850", "71812", "71823" });
                    string translatedMessage = pcList.GetPageContentValue("71853", new string[] { pcList.GetPageContentValue("71850"), pcList.GetPageContentValue("71812"), pcList.GetPageContentValue("71823") });
                    context.AddErrorResult(this.PrimaryProperty, translatedMessage);
                }
            }
        }

        /// <summary>
        /// Same flag-and-limit agreement, applied to RejectAdditionalItemsAmount,
        /// WarnAdditionalItemsAmount and AdditionalItemsAmountLimit.
        /// </summary>
        private class ValidateAdditionalItemsAmountLimit : CPBusinessRule
        {
            public ValidateAdditionalItemsAmountLimit(IPropertyInfo primaryProperty, string pageContent, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContent, fieldCaption, apiErrorCode)
            {
                base.InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                EngagementEntity target = (EngagementEntity)context.Target;

                if (target.RejectAdditionalItemsAmount || target.WarnAdditionalItemsAmount)
                {
                    if (!target.AdditionalItemsAmountLimit.HasValue)
                    {
                        // Entry 71851 fills the single argument of entry 60055.
                        PageContentNameValueList pcList = PageContentNameValueList.GetStrings(new string[] { "60055", "71851" });
                        string translatedMessage = pcList.GetPageContentValue("60055", new string[] { pcList.GetPageContentValue("71851") });
                        context.AddErrorResult(this.PrimaryProperty, translatedMessage);
                        return;
                    }
                }
                else if (target.AdditionalItemsAmountLimit.HasValue)
                {
                    // Arguments for entry 71853 are entries 71851, 71813 and 71824.
                    PageContentNameValueList pcList = PageContentNameValueList.GetStrings(new string[] { "71853", "71851", "71813", "71824" });
                    string translatedMessage = pcList.GetPageContentValue("71853", new string[] { pcList.GetPageContentValue("71851"), pcList.GetPageContentValue("71813"), pcList.GetPageContentValue("71824") });
                    context.AddErrorResult(this.PrimaryProperty, translatedMessage);
                }
            }
        }

        /// <summary>
        /// Same flag-and-limit agreement, applied to a quantity rather than an amount:
        /// RejectProductQuantity, WarnProductQuantity and ProductQuantityLimit.
        /// </summary>
        private class ValidateProductQuantityLimit : CPBusinessRule
        {
            public ValidateProductQuantityLimit(IPropertyInfo primaryProperty, string pageContent, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContent, fieldCaption, apiErrorCode)
            {
                base.InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                EngagementEntity target = (EngagementEntity)context.Target;

                if (target.RejectProductQuantity || target.WarnProductQuantity)
                {
                    if (!target.ProductQuantityLimit.HasValue)
                    {
                        PageContentNameValueList pcList = PageContentNameValueList.GetStrings(new string[] { "60055", "71847" });
                        // As in the product amount rule, the plural product caption is formatted
                        // into entry 71847, which then fills entry 60055.
                        string translatedMessage = pcList.GetPageContentValue("60055", new string[] { pcList.GetPageContentValue("71847", new string[] { GetDescriptionCommand.GetCaptionDescription("PluralTitle", "Product").Description }) });
                        context.AddErrorResult(this.PrimaryProperty, translatedMessage);
                        return;
                    }
                }
                else if (target.ProductQuantityLimit.HasValue)
                {
                    PageContentNameValueList pcList = PageContentNameValueList.GetStrings(new string[] { "71853", "71847", "71809", "71820" });
                    // Arguments for entry 71853 are entry 71847 formatted with the plural product
                    // caption, then entries 71809 and 71820.
                    string translatedMessage = pcList.GetPageContentValue("71853", new string[] { pcList.GetPageContentValue("71847", new string[] { GetDescriptionCommand.GetCaptionDescription("PluralTitle", "Product").Description }), pcList.GetPageContentValue("71809"), pcList.GetPageContentValue("71820") });
                    context.AddErrorResult(this.PrimaryProperty, translatedMessage);
                }
            }
        }

        private partial class ValidateExpenseQuantityLimit : CPBusinessRule
        {
            /// <summary>
            /// Registers the primary property as the rule's input in the same way as the other
            /// limit rules.
            /// </summary>
            public ValidateExpenseQuantityLimit(IPropertyInfo primaryProperty, string pageContent, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContent, fieldCaption, apiErrorCode)
            {
                base.InputProperties = new List<IPropertyInfo> { primaryProperty };
            }
        }

        #endregion Validate Limit Rules
        #endregion validation rules
    }
}
