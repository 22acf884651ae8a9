/*
 * Defines nested CSLA business rules for InvoiceEntity. Each rule casts the rule context's target
 * to the invoice, reads its current and original values, and reports failures through
 * IRuleContext.AddErrorResult. Its error text comes from PageContentNameValueList and is filled
 * with captions from GetDescriptionCommand. When Status.Id is not "D", the total rules reject any
 * change from the loaded value and the additional-items rule rejects edited items; when it is "D",
 * one rule checks the tax-on-sum setup and the contract limits against values fetched through
 * InvoiceCommand. The two date rules ask InvoiceCommand whether a date falls in a closed period
 * unless the "PPP" feature is on for the logged-in user, and no rule shares state with another.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Resources;
using System.Transactions;
using System.Web.UI.WebControls;

using Csla;
using Csla.Core;
using Csla.Data;
using Csla.Rules;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.Shared;
using Albezo.CommonServices.Shared.CommandObjects;
using Albezo.CommonServices.Extensions;

namespace Albezo.BusinessServices.Invoice
{
    public partial class InvoiceEntity : CPBusinessBase<InvoiceEntity>, IMetadata
    {
        #region Business Rules

        private partial class ValidateWriteOffProductTotal : CPBusinessRule
        {
            /// <summary>
            /// Rejects a change to WOProductTotal while the status is anything other than "D",
            /// comparing the current value with the one kept in OriginalValues from when the
            /// invoice was loaded.
            /// </summary>
            protected override void Execute(IRuleContext context)
            {
                // The cast assumes the rule is attached only to InvoiceEntity; any other target
                // type throws InvalidCastException.
                InvoiceEntity target = (InvoiceEntity)context.Target;

                // The unboxing cast needs the stored original to be a boxed decimal, otherwise it
                // throws. Example: loaded 250.00 and now 275.00 with status "A" gives an error,
                // while the same change with status "D" passes.
                if (target.Status.Id != "D" &&
                    (decimal)target.OriginalValues["WOProductTotal"].Value != target.WOProductTotal)
                {
                    // The message is page content 71661, with the invoice's singular caption
                    // substituted as its one argument; the sibling total rules build the same
                    // text.
                    string strMessage = PageContentNameValueList.GetStrings(new[] { "71661" })
                           .GetPageContentValue("71661", new[] { GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description });
                    // The error is attached to the rule's primary property, so it shows against
                    // that field rather than against the whole invoice.
                    context.AddErrorResult(this.PrimaryProperty, strMessage);
                }
            }
        }

        /// <summary>
        /// Same unchanged-from-original check as the write-off product rule, applied to
        /// SupportTotal.
        /// </summary>
        private class ValidateSupportTotal : CPBusinessRule
        {
            /// <summary>
            /// Passes the page content id, field caption and API error code through to
            /// CPBusinessRule unchanged.
            /// </summary>
            public ValidateSupportTotal(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode) : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
                // Only the primary property is listed as input; the comparison itself reads both
                // values straight from the target.
                this.InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                InvoiceEntity target = (InvoiceEntity)context.Target;

                // Equal values, including an unchanged zero, produce no error; any difference, up
                // or down, does.
                if (target.Status.Id != "D" &&
                     (decimal)target.OriginalValues["SupportTotal"].Value != target.SupportTotal)
                {
                    string strMessage = PageContentNameValueList.GetStrings(new[] { "71661" })
                           .GetPageContentValue("71661", new[] { GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description });
                    context.AddErrorResult(this.PrimaryProperty, strMessage);
                }
            }
        }

        /// <summary>
        /// Same unchanged-from-original check, applied to WOSupportTotal.
        /// </summary>
        private class ValidateWriteOffSupportTotal : CPBusinessRule
        {
            public ValidateWriteOffSupportTotal(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode) : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
                this.InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                InvoiceEntity target = (InvoiceEntity)context.Target;

                // Example: original 0 and current 40 with a status other than "D" gives an error;
                // putting 0 back clears it on the next run.
                if (target.Status.Id != "D" &&
                     (decimal)target.OriginalValues["WOSupportTotal"].Value != target.WOSupportTotal)
                {
                    string strMessage = PageContentNameValueList.GetStrings(new[] { "71661" })
                           .GetPageContentValue("71661", new[] { GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description});
                    context.AddErrorResult(this.PrimaryProperty, strMessage);
                }
            }
        }

        /// <summary>
        /// Same unchanged-from-original check, applied to FixedFeeTotal.
        /// </summary>
        private class ValidateFixedFeeTotal : CPBusinessRule
        {
            public ValidateFixedFeeTotal(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode) : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
                this.InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                InvoiceEntity target = (InvoiceEntity)context.Target;

                // Decimal equality ignores scale, so an original of 100.0 and a current 100.00
                // count as unchanged.
                if (target.Status.Id != "D" &&
                     (decimal)target.OriginalValues["FixedFeeTotal"].Value != target.FixedFeeTotal)
                {
                    string strMessage = PageContentNameValueList.GetStrings(new[] { "71661" })
                           .GetPageContentValue("71661", new[] { GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description });
                    context.AddErrorResult(this.PrimaryProperty, strMessage);
                }
            }
        }

        /// <summary>
        /// Guards the additional-items collection with two branches keyed on status "D".
        /// </summary>
        private class ValidateAdditionalItems : CPBusinessRule
        {
            public ValidateAdditionalItems(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode) : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
                this.InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                InvoiceEntity target = (InvoiceEntity)context.Target;

                // Outside status "D", any edited item is rejected. In status "D", the
                // AdditionalItem flag together with at least one item is itself an error, whether
                // or not the items changed.
                if (target.Status.Id != "D")
                {
                    // A null or empty collection leaves nothing to check, so no error is added.
                    if (target.AdditionalItems != null && target.AdditionalItems.Count > 0)
                    {
                        // The empty string marks that no dirty item was found; the length test
                        // below relies on it.
                        string strMessage = "";

                        foreach (AdditionalItemsEntity each in target.AdditionalItems)
                        {
                            // IsDirty is CSLA's flag for an item changed since load or newly
                            // created, and one dirty item is enough to fail.
                            if (each.IsDirty)
                            {
                                strMessage = PageContentNameValueList.GetStrings(new[] { "71661" })
                                      .GetPageContentValue("71661", new[] { GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description });
                                // Stops at the first dirty item, since the message does not depend
                                // on which item it was or how many there are.
                                break;
                            }
                        }

                        // Example: three items with only the second one dirty yields one error,
                        // not one per item.
                        if (strMessage.Length > 0)
                        {
                            context.AddErrorResult(this.PrimaryProperty, strMessage);
                            return;
                        }
                    }
                }
                else
                {
                    // Example: status "D", AdditionalItem true and two items gives an error;
                    // AdditionalItem false with the same items gives none.
                    if (target.AdditionalItem && target.AdditionalItems != null && target.AdditionalItems.Count > 0)
                    {
                        string strMessage = PageContentNameValueList.GetStrings(new[] { "71661" })
                               .GetPageContentValue("71661", new[] { GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description });

                        context.AddErrorResult(this.PrimaryProperty, strMessage);
                    }
                }
            }
        }

        /// <summary>
        /// Business Rule that, for invoices in status "D", checks the tax on sum schedule and the contract limits
        /// </summary>
        private class ValidateTaxOnSumAndContractLimits : CPBusinessRule
        {
            /// <summary>
            /// The invoice caption is captured at construction from fieldCaption and later inserted
            /// into both tax messages.
            /// </summary>
            public string InvoiceCaption { get; private set; }

            public ValidateTaxOnSumAndContractLimits(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode) : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
                InvoiceCaption = fieldCaption;
            }

            /// <summary>
            /// Builds one combined message in strMessage from two independent checks and adds it
            /// once; nothing is reported unless Status.Id is "D".
            /// </summary>
            protected override void Execute(IRuleContext context)
            {
                InvoiceEntity target = (InvoiceEntity)context.Target;
                string strMessage = string.Empty;
                // The engagement caption is fetched up front because both tax messages and the
                // contract-limit wrapper use it.
                string engTitleSingular = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Engagement").Description;

                if (target.Status.Id == "D")
                {
                    ////if we only have 1 element in the tax schedule, we should be ok
                    if (target.TaxOnSum)
                    {
                        // With TaxOnSum set, a schedule of zero or one entry passes, and two or
                        // more entries produce page content 71746.
                        if (target.TaxSchedule.Count > 1)
                        {
                            var pageContent = PageContentNameValueList.GetStrings(new[] { "71746", "61279" });
                            // 71746 is filled with the text of 61279, the engagement caption and
                            // the invoice caption, in that order.
                            strMessage = pageContent.GetPageContentValue("71746", new[] { pageContent.GetPageContentValue("61279"), engTitleSingular, InvoiceCaption });
                        }
                    }
                    else
                    {
                        // Without TaxOnSum, the invoice format's type is looked up by
                        // InvoiceFormatId; only type 1 yields message 70921, and every other type
                        // passes.
                        int invoiceFormatTypeId = InvoiceCommand.GetInvoiceFormatType(target.InvoiceFormatId.Id).GetInvoiceFormatTypeResult;
                        if (invoiceFormatTypeId == 1)
                        {
                            var pageContent = PageContentNameValueList.GetStrings(new[] { "70921", "61279" });
                            // 70921 takes four arguments, with the engagement caption used in both
                            // the second and the fourth place.
                            strMessage = pageContent.GetPageContentValue("70921", new[] { pageContent.GetPageContentValue("61279"), engTitleSingular, InvoiceCaption, engTitleSingular });
                        }
                    }

                    ////now check contract limits....at mimimum, if we have a limit we need to passback a message
                    if (target.ContractLimitAllItemsAmount == "R" || target.ContractLimitTimeAmount == "R" || target.ContractLimitTimeEffort == "R" ||
                        target.ContractLimitRequestTimeAmount == "R" || target.ContractLimitRequestTimeEffort == "R" || target.ContractLimitProductAmount == "R" ||
                        target.ContractLimitProductQuantity == "R" || target.ContractLimitExpenseAmount == "R" || target.ContractLimitExpenseQuantity == "R" ||
                        target.ContractLimitFixedFeeAmount == "R" || target.ContractLimitAdditionalItemsAmount == "R")
                    {
                        // Collects one fragment per exceeded limit, separated by ", ", and is
                        // later wrapped into message 71854.
                        string strContractLimitMessage = string.Empty;

                        // includeTimeInCapAmount picks hours (true) or days (false) when summing
                        // effort. bTimesPresent is reused in turn for time, request-time and
                        // expense entries.
                        bool includeTimeInCapAmount = true, bTimesPresent = false;

                        string invTitleSingular = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description;
                        string invTitlePlural = GetDescriptionCommand.GetCaptionDescription("PluralTitle", "Invoice").Description;
                        string prodTitlePlural = GetDescriptionCommand.GetCaptionDescription("PluralTitle", "Product").Description;
                        var csPCValues = PageContentNameValueList.GetStrings(new[] {
                            "71793", "71794", "71795",
                            "71796", "71797", "71798",
                            "71799", "71800", "71801",
                            "71802", "71803", "71854"});

                        // Only billing types "MD" and "D" without UseBODailyConversion switch the
                        // effort sums to day counts; every other combination keeps hours.
                        if (target.BillingType.Id == "MD" || target.BillingType.Id == "D")
                        {
                            if (!target.UseBODailyConversion)
                            {
                                includeTimeInCapAmount = false;
                            }
                        }

                        // A single call fetches every available contract value for this invoice,
                        // engagement, billing type, conversion flag and currency, and all
                        // comparisons below read from its result.
                        InvoiceCommand invoiceCmd = InvoiceCommand.GetAvailableContractValues(
                            target.InvoiceID,
                            target.EngagementID.Id,
                            target.BillingType.Id,
                            target.UseBODailyConversion,
                            target.InvoiceCurrency.Id);

                        // Each available value is nullable, and a null value skips its limit check
                        // through the HasValue tests below.
                        decimal? availableAllItemsAmount = invoiceCmd.GetAvailableContractValuesResult.AvailableAllItemsAmount;
                        decimal? availableTimeAmount = invoiceCmd.GetAvailableContractValuesResult.AvailableTimeAmount;
                        decimal? availableTimeEffort = invoiceCmd.GetAvailableContractValuesResult.AvailableTimeEffort;
                        decimal? availableRequestTimeAmount = invoiceCmd.GetAvailableContractValuesResult.AvailableRequestTimeAmount;
                        decimal? availableRequestTimeEffort = invoiceCmd.GetAvailableContractValuesResult.AvailableRequestTimeEffort;
                        decimal? availableProductAmount = invoiceCmd.GetAvailableContractValuesResult.AvailableProductAmount;
                        decimal? availableProductQuantity = invoiceCmd.GetAvailableContractValuesResult.AvailableProductQuantity;
                        decimal? availableExpenseAmount = invoiceCmd.GetAvailableContractValuesResult.AvailableExpenseAmount;
                        decimal? availableExpenseQuantity = invoiceCmd.GetAvailableContractValuesResult.AvailableExpenseQuantity;
                        decimal? availableFixedFeeAmount = invoiceCmd.GetAvailableContractValuesResult.AvailableFixedFeeAmount;
                        decimal? availableAdditionalItemsAmount = invoiceCmd.GetAvailableContractValuesResult.AvailableAdditionalItemsAmount;

                        if (target.Times.Count > 0)
                            bTimesPresent = true;

                        // Compares the remaining contract time amount with the billed, written-off
                        // and adjustment totals added together.
                        if (target.ContractLimitTimeAmount == "R" && availableTimeAmount.HasValue)
                        {
                            if (bTimesPresent)
                            {
                                // Example: available 1000 with TimeTotal 900, WOTimeTotal 50 and
                                // TimeTotalAdj 100 sums to 1050, which exceeds 1000, so the
                                // fragment is the 71793 text followed by 1000.
                                if (availableTimeAmount < target.TimeTotal + target.WOTimeTotal + target.TimeTotalAdj)
                                {
                                    // Assigned rather than appended because this is the first
                                    // possible fragment, so no separator is needed.
                                    strContractLimitMessage = csPCValues.GetPageContentValue("71793") + " " + availableTimeAmount.ToString();
                                }
                            }
                            else  // No Times, but Times Adjustments were present.
                            {
                                // With no time entries, only a nonzero adjustment is checked, and
                                // it is compared on its own.
                                if (target.TimeTotalAdj != 0)
                                {
                                    if (availableTimeAmount < target.TimeTotalAdj)
                                    {
                                        strContractLimitMessage = csPCValues.GetPageContentValue("71793") + " " + availableTimeAmount.ToString();
                                    }
                                }
                            }
                        }

                        // Effort is checked only when time entries exist; an adjustment alone
                        // never triggers this check.
                        if (target.ContractLimitTimeEffort == "R" && availableTimeEffort.HasValue && bTimesPresent)
                        {
                            // The running total is a nullable decimal, so a null term would make
                            // the sum null and the comparison below false.
                            decimal? invTimesAmount = 0;

                            if (includeTimeInCapAmount)
                            {
                                for (int i = 0; i < target.Times.Count; i++)
                                {
                                    // Convert.ToInt16 turns IncludeOvertime into 1 or 0, so
                                    // overtime counts only when the flag is set. Example:
                                    // RegularHours 8, AmountWrittenOff 1, OvertimeHours 2 and
                                    // OvertimeAmountWrittenOff 0 sum to 11 with the flag and 9
                                    // without.
                                    invTimesAmount = invTimesAmount + target.Times[i].RegularHours + target.Times[i].AmountWrittenOff
                                        + (Convert.ToInt16(target.IncludeOvertime) * (target.Times[i].OvertimeHours + target.Times[i].OvertimeAmountWrittenOff));
                                }
                            }
                            else
                            {
                                for (int i = 0; i < target.Times.Count; i++)
                                {
                                    // Same sum, using RegularDays and OvertimeDays for day-based
                                    // billing.
                                    invTimesAmount = invTimesAmount + target.Times[i].RegularDays + target.Times[i].AmountWrittenOff
                                        + (Convert.ToInt16(target.IncludeOvertime) * (target.Times[i].OvertimeDays + target.Times[i].OvertimeAmountWrittenOff));
                                }
                            }

                            if (availableTimeEffort < invTimesAmount)
                            {
                                // The separator is added only when an earlier fragment exists,
                                // giving "a, b" and never a leading comma.
                                if (strContractLimitMessage != string.Empty)
                                    strContractLimitMessage += ", ";

                                strContractLimitMessage += csPCValues.GetPageContentValue("71794") + " " + availableTimeEffort.ToString();
                            }
                        }

                        // bTimesPresent now reflects request-time entries, so the time-effort
                        // check above must run before this reassignment.
                        if (target.RequestTimes.Count > 0)
                            bTimesPresent = true;
                        else
                            bTimesPresent = false;

                        if (target.ContractLimitRequestTimeAmount == "R" && availableRequestTimeAmount.HasValue)
                        {
                            if (bTimesPresent)
                            {
                                // Same shape as the time amount: SupportTotal plus WOSupportTotal
                                // plus SupportTotalAdj, checked against the available request-time
                                // amount.
                                if (availableRequestTimeAmount < target.SupportTotal + target.WOSupportTotal + target.SupportTotalAdj)
                                {
                                    if (strContractLimitMessage != string.Empty)
                                        strContractLimitMessage += ", ";

                                    strContractLimitMessage += csPCValues.GetPageContentValue("71795") + " " + availableRequestTimeAmount.ToString();
                                }
                            }
                            else
                            {
                                // With no request-time entries, only a nonzero SupportTotalAdj is
                                // compared, on its own.
                                if (target.SupportTotalAdj != 0)
                                {
                                    if (availableRequestTimeAmount < target.SupportTotalAdj)
                                    {
                                        if (strContractLimitMessage != string.Empty)
                                            strContractLimitMessage += ", ";

                                        strContractLimitMessage += csPCValues.GetPageContentValue("71795") + " " + availableRequestTimeAmount.ToString();
                                    }
                                }
                            }
                        }

                        // Request-time effort is summed only when request-time entries exist, in
                        // hours or days according to includeTimeInCapAmount.
                        if (target.ContractLimitRequestTimeEffort == "R" && availableRequestTimeEffort.HasValue && bTimesPresent)
                        {
                            decimal? invRequestTimesAmount = 0;

                            if (includeTimeInCapAmount)
                            {
                                for (int i = 0; i < target.RequestTimes.Count; i++)
                                {
                                    // Uses the same overtime rule as time entries; for example,
                                    // two entries of 4 regular hours with no write-offs or
                                    // overtime sum to 8.
                                    invRequestTimesAmount = invRequestTimesAmount + target.RequestTimes[i].RegularHours + target.RequestTimes[i].AmountWrittenOff
                                        + (Convert.ToInt16(target.IncludeOvertime) * (target.RequestTimes[i].OvertimeHours + target.RequestTimes[i].OvertimeAmountWrittenOff));
                                }
                            }
                            else
                            {
                                for (int i = 0; i < target.RequestTimes.Count; i++)
                                {
                                    invRequestTimesAmount = invRequestTimesAmount + target.RequestTimes[i].RegularDays + target.RequestTimes[i].AmountWrittenOff
                                        + (Convert.ToInt16(target.IncludeOvertime) * (target.RequestTimes[i].OvertimeDays + target.RequestTimes[i].OvertimeAmountWrittenOff));
                                }
                            }
                            if (availableRequestTimeEffort < invRequestTimesAmount)
                            {
                                if (strContractLimitMessage != string.Empty)
                                    strContractLimitMessage += ", ";

                                strContractLimitMessage += csPCValues.GetPageContentValue("71796") + " " + availableRequestTimeEffort.ToString();
                            }
                        }

                        // Both product limits apply only when the invoice has product lines, and
                        // no product adjustment enters either comparison.
                        if (target.Products.Count > 0)
                        {
                            if (target.ContractLimitProductAmount == "R" && availableProductAmount.HasValue)
                            {
                                if (availableProductAmount < target.ProductTotal + target.WOProductTotal)
                                {
                                    if (strContractLimitMessage != string.Empty)
                                        strContractLimitMessage += ", ";

                                    // The product plural caption is the single argument of 71797.
                                    strContractLimitMessage += csPCValues.GetPageContentValue("71797", new[] { prodTitlePlural }) + " " + availableProductAmount.ToString();
                                }
                            }

                            if (target.ContractLimitProductQuantity == "R" && availableProductQuantity.HasValue)
                            {
                                // Quantities are summed across all product lines; written-off
                                // amounts play no part in this limit.
                                decimal? invProdQty = 0;

                                for (int i = 0; i < target.Products.Count; i++)
                                {
                                    invProdQty = invProdQty + target.Products[i].Quantity;
                                }

                                // Example: quantities 3, 5 and 2 total 10, so an available
                                // quantity of 8 adds the 71798 fragment followed by 8.
                                if (availableProductQuantity < invProdQty)
                                {
                                    if (strContractLimitMessage != string.Empty)
                                        strContractLimitMessage += ", ";

                                    strContractLimitMessage += csPCValues.GetPageContentValue("71798", new[] { prodTitlePlural }) + " " + availableProductQuantity.ToString();
                                }
                            }
                        }

                        // From here on, bTimesPresent means that expense entries exist.
                        if (target.Expenses.Count > 0)
                            bTimesPresent = true;
                        else
                            bTimesPresent = false;

                        if (target.ContractLimitExpenseAmount == "R" && availableExpenseAmount.HasValue)
                        {
                            if (bTimesPresent)
                            {
                                // The expense total, write-off and adjustment added together are
                                // compared with the available expense amount.
                                if (availableExpenseAmount < target.ExpenseTotal + target.WOExpenseTotal + target.ExpenseTotalAdj)
                                {
                                    if (strContractLimitMessage != string.Empty)
                                        strContractLimitMessage += ", ";

                                    strContractLimitMessage += csPCValues.GetPageContentValue("71799") + " " + availableExpenseAmount.ToString();
                                }
                            }
                            else
                            {
                                // With no expense entries, only a nonzero ExpenseTotalAdj is
                                // compared, on its own.
                                if (target.ExpenseTotalAdj != 0)
                                {
                                    if (availableExpenseAmount < target.ExpenseTotalAdj)
                                    {
                                        if (strContractLimitMessage != string.Empty)
                                            strContractLimitMessage += ", ";

                                        strContractLimitMessage += csPCValues.GetPageContentValue("71799") + " " + availableExpenseAmount.ToString();
                                    }
                                }
                            }
                        }

                        // Expense quantity is checked only when expense entries exist.
                        if (target.ContractLimitExpenseQuantity == "R" && availableExpenseQuantity.HasValue && bTimesPresent)
                        {
                            decimal? invExpQty = 0;

                            for (int i = 0; i < target.Expenses.Count; i++)
                            {
                                invExpQty = invExpQty + target.Expenses[i].Quantity;
                            }

                            if (availableExpenseQuantity < invExpQty)
                            {
                                if (strContractLimitMessage != string.Empty)
                                    strContractLimitMessage += ", ";

                                strContractLimitMessage += csPCValues.GetPageContentValue("71800") + " " + availableExpenseQuantity.ToString();
                            }
                        }

                        // The fixed-fee limit compares FixedFeeTotal alone, and only when
                        // fixed-fee lines exist.
                        if (target.ContractLimitFixedFeeAmount == "R" && availableFixedFeeAmount.HasValue)
                        {
                            if (target.FixedFees.Count > 0)
                            {
                                if (availableFixedFeeAmount < target.FixedFeeTotal)
                                {
                                    if (strContractLimitMessage != string.Empty)
                                        strContractLimitMessage += ", ";

                                    strContractLimitMessage += csPCValues.GetPageContentValue("71801") + " " + availableFixedFeeAmount.ToString();
                                }
                            }
                        }

                        // Follows the same shape as time: with items present it compares total
                        // plus adjustment, and otherwise it compares a nonzero adjustment alone.
                        if (target.ContractLimitAdditionalItemsAmount == "R" && availableAdditionalItemsAmount.HasValue)
                        {
                            if (target.AdditionalItems.Count > 0)
                            {
                                if (availableAdditionalItemsAmount < target.AdditionalItemsTotal + target.AdditionalItemsAdj)
                                {
                                    if (strContractLimitMessage != string.Empty)
                                        strContractLimitMessage += ", ";

                                    strContractLimitMessage += csPCValues.GetPageContentValue("71802") + " " + availableAdditionalItemsAmount.ToString();
                                }
                            }
                            else
                            {
                                if (target.AdditionalItemsAdj != 0)
                                {
                                    if (availableAdditionalItemsAmount < target.AdditionalItemsAdj)
                                    {
                                        if (strContractLimitMessage != string.Empty)
                                            strContractLimitMessage += ", ";

                                        strContractLimitMessage += csPCValues.GetPageContentValue("71802") + " " + availableAdditionalItemsAmount.ToString();
                                    }
                                }
                            }
                        }

                        // The all-items limit sums every category whether or not that category has
                        // lines.
                        if (target.ContractLimitAllItemsAmount == "R" && availableAllItemsAmount.HasValue)
                        {
                            // Example: time 500, support 200, products 100, expenses 50, fixed
                            // fees 150 and additional items 0, with no write-offs or adjustments,
                            // total 1000; an available 900 adds the 71803 fragment.
                            decimal? totalAmount = target.TimeTotal + target.WOTimeTotal + target.TimeTotalAdj
                                + target.SupportTotal + target.WOSupportTotal + target.SupportTotalAdj
                                + target.ProductTotal + target.WOProductTotal
                                + target.ExpenseTotal + target.WOExpenseTotal + target.ExpenseTotalAdj
                                + target.FixedFeeTotal
                                + target.AdditionalItemsTotal + target.AdditionalItemsAdj;

                            if (availableAllItemsAmount < totalAmount)
                            {
                                if (strContractLimitMessage != string.Empty)
                                    strContractLimitMessage += ", ";

                                strContractLimitMessage += csPCValues.GetPageContentValue("71803") + " " + availableAllItemsAmount.ToString();
                            }
                        }

                        // Fragments are wrapped only if at least one limit was exceeded; a flagged
                        // limit that is not exceeded adds nothing.
                        if (strContractLimitMessage != string.Empty)
                        {
                            // A single space separates the tax message from the contract-limit
                            // message when both exist.
                            if (strMessage != string.Empty)
                                strMessage = strMessage + " ";

                            // 71854 receives the engagement caption, the invoice singular caption,
                            // the fragment list, the invoice plural caption and the invoice
                            // singular caption again.
                            strMessage += csPCValues.GetPageContentValue("71854", new[] { engTitleSingular, invTitleSingular, strContractLimitMessage, invTitlePlural, invTitleSingular });
                        }
                    }

                    if (strMessage != string.Empty) // add the error
                    {
                        // Added without a property, so the error belongs to the invoice as a
                        // whole.
                        context.AddErrorResult(strMessage);
                    }
                }
            }
        }

        /// <summary>
        /// Rejects an invoice date that falls in a closed period for the billing office, unless the
        /// "PPP" feature is on.
        /// </summary>
        private class ValidateInvoiceDateRule : CPBusinessRule
        {
            public ValidateInvoiceDateRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode) : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
                this.InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                InvoiceEntity target = (InvoiceEntity)context.Target;
                Guid mUser;
                // The logged-in user id is read as text from CSLA's global context; a missing
                // entry or text that is not a Guid throws here.
                mUser = new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString());

                short createRecord = 0;
                short editRecord = 0;
                // allowOverride starts true, so when the feature is on no closed-period lookup
                // happens and the rule passes.
                bool allowOverride = true;

                var isPPPOn = Albezo.CommonServices.CPFeatures.CheckFeature(mUser.ToString(), "PPP", false, true);
                if (!isPPPOn)
                {
                    // BillingOfficeID goes through its string form into a Guid, and "I" is passed
                    // as the third argument of the period lookup.
                    var inClosedPeriodResult = InvoiceCommand.IsInClosedPeriod(new Guid(target.BillingOfficeID.ToString()), target.InvoiceDate, "I");
                    createRecord = inClosedPeriodResult.InClosedPeriodResult.CreateRecord;
                    editRecord = inClosedPeriodResult.InClosedPeriodResult.EditRecord;

                    // A new invoice needs a nonzero CreateRecord and an existing one a nonzero
                    // EditRecord. Example: an existing invoice with EditRecord 0 fails, while a
                    // new one with CreateRecord 1 passes.
                    if ((target.IsNew && createRecord == 0) || (!target.IsNew && editRecord == 0))
                    {
                        allowOverride = false;
                    }
                }

                if (!allowOverride)
                {
                    // The error is page content 70996 with the invoice singular caption as its
                    // argument, attached to the date property.
                    string strMessage = PageContentNameValueList.GetStrings(new[] { "70996" })
                               .GetPageContentValue("70996", new[] { GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description });

                    context.AddErrorResult(this.PrimaryProperty, strMessage);
                }
            }
        }

        /// <summary>
        /// Same closed-period check as the invoice date rule, applied to InvoicePostingDate.
        /// </summary>
        private class ValidateInvoicePostingDateRule : CPBusinessRule
        {
            public ValidateInvoicePostingDateRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode) : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
                this.InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                InvoiceEntity target = (InvoiceEntity)context.Target;
                Guid mUser;
                mUser = new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString());

                short createRecord = 0;
                short editRecord = 0;
                bool allowOverride = true;

                var isPPPOn = Albezo.CommonServices.CPFeatures.CheckFeature(mUser.ToString(), "PPP", false, true);
                if (!isPPPOn)
                {
                    var inClosedPeriodResult = InvoiceCommand.IsInClosedPeriod(new Guid(target.BillingOfficeID.ToString()), target.InvoicePostingDate, "I");
                    createRecord = inClosedPeriodResult.InClosedPeriodResult.CreateRecord;
                    editRecord = inClosedPeriodResult.InClosedPeriodResult.EditRecord;

                    // The same new-versus-existing test decides the result, so CreateRecord
                    // matters only for unsaved invoices.
                    if ((target.IsNew && createRecord == 0) || (!target.IsNew && editRecord == 0))
                    {
                        allowOverride = false;
                    }
                }

                if (!allowOverride)
                {
                    // Unlike the invoice date rule, message 70976 is used without arguments.
                    string strMessage = PageContentNameValueList.GetStrings(new[] { "70976" })
                                        .GetPageContentValue("70976");
                    context.AddErrorResult(this.PrimaryProperty, strMessage);
                }
            }
        }

        private partial class ValidateDeleteRule : CPBusinessRule
        {
            /// <summary>
            /// Passes the page content id, caption and API error code to CPBusinessRule and lists
            /// the primary property as the rule's only input.
            /// </summary>
            public ValidateDeleteRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode) : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
                this.InputProperties = new List<IPropertyInfo> { primaryProperty };
            }
        }

        #endregion
    }
}
