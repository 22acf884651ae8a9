/*
 * Holds the CSLA business rules that lock invoice fields once an invoice is no longer a draft
 * (status Id "D"), plus extra checks that apply while it is still a draft. Each nested rule casts
 * context.Target to InvoiceEntity and compares the current property value with the value kept in
 * OriginalValues under a string key. When a rule is broken, it looks up a page-content message by
 * ID, fills it with captions from GetDescriptionCommand, and records it with
 * context.AddErrorResult on the rule's primary property. The draft-side checks depend on invoice
 * flags such as FedAudit, PreventInvoiceModifications, PreventPaymentDueDateChange and
 * PreventInvoiceDateChanges. The rules keep no state of their own; everything they read comes from
 * the invoice at the moment the rule runs.
 */
using System;
using System.Collections.Generic;
using Csla;
using Csla.Rules;
using Csla.Core;
using Csla.Rules.CommonRules;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Logging;
using Albezo.CommonServices.Shared;
using Albezo.CommonServices.Shared.CommandObjects;
using Microsoft.Practices.EnterpriseLibrary.Data;
using MoreLinq;

namespace Albezo.BusinessServices.Invoice
{
    public partial class InvoiceEntity : CPBusinessBase<InvoiceEntity>, IMetadata
    {
        /// <summary>
        /// Locks Description on a non-draft invoice and on a draft that is in FED audit. On any
        /// other draft it only caps the length at 255 characters.
        /// </summary>
        class CanDescriptionBeModified : CPBusinessRule
        {
            /// <summary>
            /// Passes the page content ID, caption and API error code to CPBusinessRule and
            /// registers the primary property as the rule's only CSLA input property. Every rule in
            /// this file is constructed the same way.
            /// </summary>
            public CanDescriptionBeModified(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode) : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode) => InputProperties = new List<IPropertyInfo> { primaryProperty };

            protected override void Execute(IRuleContext context)
            {
                // context.Target is cast directly, so this rule must only be attached to an
                // InvoiceEntity; any other target type makes the cast throw InvalidCastException.
                var invoice = (InvoiceEntity)context.Target;

                // Any status other than "D" counts as non-draft, so the description must still
                // equal the value recorded in OriginalValues.
                if (invoice.Status.Id != "D")
                {
                    // Equals is called on the stored original, so that value must not be null when
                    // this runs. For strings the comparison is by content and case-sensitive, so a
                    // change of case alone counts as a change.
                    if (!invoice.OriginalValues["Description"].Value.Equals(invoice.Description))
                    {
                        // The message is fetched only after a change is found, and the singular
                        // Invoice caption is substituted into message 71661.
                        var messageErrorData = PageContentNameValueList.GetStrings("71661");
                        var description = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description;
                        var message = messageErrorData.GetPageContentValue("71661", description);

                        context.AddErrorResult(PrimaryProperty, message);
                    }
                }
                else // Invoice status is DRAFT
                {
                    // If in FED Audit, Descriptions cannot be changed
                    if (invoice.FedAudit)
                    {
                        // A draft in FED audit gets message 71662, filled with the singular
                        // Engagement caption instead of the Invoice one.
                        if (!invoice.OriginalValues["Description"].Value.Equals(invoice.Description))
                        {
                            var messageErrorData = PageContentNameValueList.GetStrings("71662");
                            var description = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Engagement").Description;
                            var message = messageErrorData.GetPageContentValue("71662", description);

                            context.AddErrorResult(PrimaryProperty, message);
                        }
                    }
                    // Not in FED Audit, Check to make sure that the Description is not too long
                    else if (invoice.Description.Length > 255)
                    {
                        // Reached only for a draft outside FED audit: a 256-character description
                        // fails and a 255-character one passes. The length test does not look at
                        // the original, so an over-long description reports 90493 even if it was
                        // never edited.
                        var messageErrorData = PageContentNameValueList.GetStrings("90493");
                        var message = messageErrorData.GetPageContentValue("90493");

                        context.AddErrorResult(PrimaryProperty, message);
                    }
                }
            }
        }

        /// <summary>
        /// Guards TimeTotalAdj: it is frozen outside draft, and on a draft it is frozen only when
        /// PreventInvoiceModifications is set. The expense, support and additional-items adjustment
        /// rules below follow the same logic for their own keys.
        /// </summary>
        class CanTimeAdjustmentBeModified : CPBusinessRule
        {
            public CanTimeAdjustmentBeModified(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode) : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode) => InputProperties = new List<IPropertyInfo> { primaryProperty };

            protected override void Execute(IRuleContext context)
            {
                var invoice = (InvoiceEntity)context.Target;

                // In the non-draft branch any change to TimeTotalAdj is rejected, whatever
                // PreventInvoiceModifications says.
                if (invoice.Status.Id != "D")
                {
                    // The original is unboxed with a decimal cast, so OriginalValues must hold a
                    // boxed decimal under this key. Decimal equality ignores trailing zeros, so
                    // 10.0 and 10.00 count as unchanged.
                    if ((decimal)invoice.OriginalValues["TimeTotalAdj"].Value != invoice.TimeTotalAdj)
                    {
                        var messageErrorData = PageContentNameValueList.GetStrings("71661");
                        var description = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description;
                        var message = messageErrorData.GetPageContentValue("71661", description);

                        context.AddErrorResult(PrimaryProperty, message);
                    }
                }
                else // Invoice status is DRAFT
                {
                    // A draft without PreventInvoiceModifications is not checked at all, so any
                    // adjustment value is accepted.
                    if (invoice.PreventInvoiceModifications)
                    {
                        if ((decimal)invoice.OriginalValues["TimeTotalAdj"].Value != invoice.TimeTotalAdj)
                        {
                            // Message 71663 takes two captions in this order: the plural Resource
                            // title, then the singular Invoice title.
                            var messageErrorData = PageContentNameValueList.GetStrings("71663");
                            var resource = GetDescriptionCommand.GetCaptionDescription("PluralTitle", "Resource").Description;
                            var invoiceSing = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description;
                            var message = messageErrorData.GetPageContentValue("71663", resource, invoiceSing);

                            context.AddErrorResult(PrimaryProperty, message);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Applies the same logic as CanTimeAdjustmentBeModified to ExpenseTotalAdj, with the same
        /// messages 71661 and 71663.
        /// </summary>
        class CanExpenseAdjustmentBeModified : CPBusinessRule
        {
            public CanExpenseAdjustmentBeModified(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode) : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode) => InputProperties = new List<IPropertyInfo> { primaryProperty };

            protected override void Execute(IRuleContext context)
            {
                var invoice = (InvoiceEntity)context.Target;

                if (invoice.Status.Id != "D")
                {
                    if ((decimal)invoice.OriginalValues["ExpenseTotalAdj"].Value != invoice.ExpenseTotalAdj)
                    {
                        var messageErrorData = PageContentNameValueList.GetStrings("71661");
                        var description = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description;
                        var message = messageErrorData.GetPageContentValue("71661", description);

                        context.AddErrorResult(PrimaryProperty, message);
                    }
                }
                else // Invoice status is DRAFT
                {
                    // Uses PreventInvoiceModifications, the same flag read by all four adjustment
                    // rules, so one setting freezes every adjustment on a draft together.
                    if (invoice.PreventInvoiceModifications)
                    {
                        if ((decimal)invoice.OriginalValues["ExpenseTotalAdj"].Value != invoice.ExpenseTotalAdj)
                        {
                            var messageErrorData = PageContentNameValueList.GetStrings("71663");
                            var resource = GetDescriptionCommand.GetCaptionDescription("PluralTitle", "Resource").Description;
                            var invoiceSing = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description;
                            var message = messageErrorData.GetPageContentValue("71663", resource, invoiceSing);

                            context.AddErrorResult(PrimaryProperty, message);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Applies the same adjustment logic to SupportTotalAdj.
        /// </summary>
        class CanSupportAdjustmentBeModified : CPBusinessRule
        {
            public CanSupportAdjustmentBeModified(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode) : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode) => InputProperties = new List<IPropertyInfo> { primaryProperty };

            protected override void Execute(IRuleContext context)
            {
                var invoice = (InvoiceEntity)context.Target;

                if (invoice.Status.Id != "D")
                {
                    // The decimal unboxing needs a boxed decimal stored under SupportTotalAdj, as
                    // with the other adjustment keys.
                    if ((decimal)invoice.OriginalValues["SupportTotalAdj"].Value != invoice.SupportTotalAdj)
                    {
                        var messageErrorData = PageContentNameValueList.GetStrings("71661");
                        var description = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description;
                        var message = messageErrorData.GetPageContentValue("71661", description);

                        context.AddErrorResult(PrimaryProperty, message);
                    }
                }
                else // Invoice status is DRAFT
                {
                    if (invoice.PreventInvoiceModifications)
                    {
                        if ((decimal)invoice.OriginalValues["SupportTotalAdj"].Value != invoice.SupportTotalAdj)
                        {
                            var messageErrorData = PageContentNameValueList.GetStrings("71663");
                            var resource = GetDescriptionCommand.GetCaptionDescription("PluralTitle", "Resource").Description;
                            var invoiceSing = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description;
                            var message = messageErrorData.GetPageContentValue("71663", resource, invoiceSing);

                            context.AddErrorResult(PrimaryProperty, message);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Applies the same adjustment logic to AdditionalItemsAdj. Unlike the other three
        /// adjustment keys, this one has no "Total" in its name.
        /// </summary>
        class CanAdditionalItemsAdjustmentBeModified : CPBusinessRule
        {
            public CanAdditionalItemsAdjustmentBeModified(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode) : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode) => InputProperties = new List<IPropertyInfo> { primaryProperty };

            protected override void Execute(IRuleContext context)
            {
                var invoice = (InvoiceEntity)context.Target;

                if (invoice.Status.Id != "D")
                {
                    if ((decimal)invoice.OriginalValues["AdditionalItemsAdj"].Value != invoice.AdditionalItemsAdj)
                    {
                        var messageErrorData = PageContentNameValueList.GetStrings("71661");
                        var description = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description;
                        var message = messageErrorData.GetPageContentValue("71661", description);

                        context.AddErrorResult(PrimaryProperty, message);
                    }
                }
                else // Invoice status is DRAFT
                {
                    if (invoice.PreventInvoiceModifications)
                    {
                        if ((decimal)invoice.OriginalValues["AdditionalItemsAdj"].Value != invoice.AdditionalItemsAdj)
                        {
                            var messageErrorData = PageContentNameValueList.GetStrings("71663");
                            var resource = GetDescriptionCommand.GetCaptionDescription("PluralTitle", "Resource").Description;
                            var invoiceSing = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description;
                            var message = messageErrorData.GetPageContentValue("71663", resource, invoiceSing);

                            context.AddErrorResult(PrimaryProperty, message);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Freezes PaymentDueDate outside draft. On a draft with PreventPaymentDueDateChange set,
        /// the due date must equal InvoiceDate plus DueDateCalc days; otherwise, once set, it must
        /// not fall before InvoiceDate.
        /// </summary>
        class ValidatePaymentDueDate : CPBusinessRule
        {
            public ValidatePaymentDueDate(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode) : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode) => InputProperties = new List<IPropertyInfo> { primaryProperty };

            protected override void Execute(IRuleContext context)
            {
                var invoice = (InvoiceEntity)context.Target;

                if (invoice.Status.Id != "D")
                {
                    // The original is unboxed as a CSLA SmartDate, so OriginalValues must hold a
                    // SmartDate under PaymentDueDate for non-draft invoices.
                    if ((SmartDate)invoice.OriginalValues["PaymentDueDate"].Value != invoice.PaymentDueDate)
                    {
                        var messageErrorData = PageContentNameValueList.GetStrings("71661");
                        var description = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description;
                        var message = messageErrorData.GetPageContentValue("71661", description);

                        context.AddErrorResult(PrimaryProperty, message);
                    }
                }
                else // Invoice status is DRAFT
                {
                    // This branch does not compare with the original; it recomputes the expected
                    // date. So a draft whose InvoiceDate was moved fails here unless the due date
                    // is moved along with it.
                    if (invoice.PreventPaymentDueDateChange)
                    {
                        // Derives the only allowed due date. With InvoiceDate at midnight and
                        // DueDateCalc 30, expectedPaymentDue is midnight 30 days later, and a due
                        // date 29 or 31 days out fails with 71733. Both sides are full DateTime
                        // values, so a different time of day also fails.
                        var expectedPaymentDue = ((DateTime)invoice.InvoiceDate).AddDays(invoice.DueDateCalc);

                        if (expectedPaymentDue != (DateTime)invoice.PaymentDueDate)
                        {
                            var messageErrorData = PageContentNameValueList.GetStrings("71733");
                            var resource = GetDescriptionCommand.GetCaptionDescription("PluralTitle", "Resource").Description;
                            var message = messageErrorData.GetPageContentValue("71733", resource);

                            context.AddErrorResult(PrimaryProperty, message);
                        }
                    }
                    else // The PaymentDueDate is editable
                    {
                        // If the PaymentDueDate set, check to make sure that the InvoiceDate does not occur after the PaymentDueDate
                        if (!invoice.PaymentDueDate.IsEmpty && invoice.InvoiceDate > invoice.PaymentDueDate)
                        {
                            // Reached when the due date is editable and set. An InvoiceDate later
                            // than the due date fails, but equal dates pass because the test is
                            // strict. An empty due date skips the check entirely.
                            var messageErrorData = PageContentNameValueList.GetStrings("71664");
                            var description = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description;
                            var message = messageErrorData.GetPageContentValue("71664", description);

                            context.AddErrorResult(PrimaryProperty, message);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Outside draft, the invoice number must match its original. On a draft it must pass
        /// InvoiceCommand.IsDraftInvoiceNumberUnique.
        /// </summary>
        class ValidateInvoiceNumber : CPBusinessRule
        {
            public ValidateInvoiceNumber(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode) : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode) => InputProperties = new List<IPropertyInfo> { primaryProperty };

            protected override void Execute(IRuleContext context)
            {
                var invoice = (InvoiceEntity)context.Target;

                if (invoice.Status.Id != "D")
                {
                    // The stored original is kept under the InvoiceNumber key, while the current
                    // value compared against it is DisplayInvoiceID.
                    if (!invoice.OriginalValues["InvoiceNumber"].Value.Equals(invoice.DisplayInvoiceID))
                    {
                        var messageErrorData = PageContentNameValueList.GetStrings("71661");
                        var description = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description;
                        var message = messageErrorData.GetPageContentValue("71661", description);

                        context.AddErrorResult(PrimaryProperty, message);
                    }
                }
                else // Invoice status is DRAFT
                {
                    // Runs on every draft evaluation, whether or not the number changed. It passes
                    // the billing office Id, InvoiceID and DisplayInvoiceID in that order.
                    var uniquenessResult = InvoiceCommand.IsDraftInvoiceNumberUnique(invoice.BillingOfficeID.Id, invoice.InvoiceID, invoice.DisplayInvoiceID);

                    // A false BResult raises 71665, filled with the singular Invoice caption.
                    if (!uniquenessResult.BResult)
                    {
                        var messageErrorData = PageContentNameValueList.GetStrings("71665");
                        var description = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description;
                        var message = messageErrorData.GetPageContentValue("71665", description);

                        context.AddErrorResult(PrimaryProperty, message);
                    }
                }
            }
        }

        /// <summary>
        /// Freezes ExchangeApplied outside draft. On a draft, only the codes DO and DI are
        /// accepted.
        /// </summary>
        class ValidateExchangeApplied : CPBusinessRule
        {
            public ValidateExchangeApplied(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode) : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode) => InputProperties = new List<IPropertyInfo> { primaryProperty };

            protected override void Execute(IRuleContext context)
            {
                var invoice = (InvoiceEntity)context.Target;

                if (invoice.Status.Id != "D")
                {
                    if (!invoice.OriginalValues["ExchangeApplied"].Value.Equals(invoice.ExchangeApplied))
                    {
                        var messageErrorData = PageContentNameValueList.GetStrings("71661");
                        var description = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description;
                        var message = messageErrorData.GetPageContentValue("71661", description);

                        context.AddErrorResult(PrimaryProperty, message);
                    }
                }
                else // Invoice status is DRAFT
                {
                    // Upper-casing makes the test case-insensitive: "di" and "Do" pass, while "DX"
                    // or an empty string fail. ToUpper follows the current culture and needs a
                    // non-null value.
                    var upperExchange = invoice.ExchangeApplied.ToUpper();

                    if (upperExchange != "DO" &&
                        upperExchange != "DI")
                    {
                        var messageErrorData = PageContentNameValueList.GetStrings("71666");
                        var message = messageErrorData.GetPageContentValue("71666");

                        context.AddErrorResult(PrimaryProperty, message);
                    }
                }
            }
        }

        /// <summary>
        /// Mirrors ValidatePaymentDueDate from the invoice-date side. The date is frozen outside
        /// draft, frozen on a draft when PreventInvoiceDateChanges is set, and otherwise checked
        /// against the due date.
        /// </summary>
        class ValidateInvoiceDate : CPBusinessRule
        {
            public ValidateInvoiceDate(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode) : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode) => InputProperties = new List<IPropertyInfo> { primaryProperty };

            protected override void Execute(IRuleContext context)
            {
                var invoice = (InvoiceEntity)context.Target;

                if (invoice.Status.Id != "D")
                {
                    // For non-draft invoices the original must be a SmartDate stored under
                    // InvoiceDate, the same unboxing used in the draft branch.
                    if ((SmartDate)(invoice.OriginalValues["InvoiceDate"].Value) != invoice.InvoiceDate)
                    {
                        var messageErrorData = PageContentNameValueList.GetStrings("71661");
                        var description = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description;
                        var message = messageErrorData.GetPageContentValue("71661", description);

                        context.AddErrorResult(PrimaryProperty, message);
                    }
                }
                else // Invoice status is DRAFT
                {
                    if (invoice.PreventInvoiceDateChanges)
                    {
                        // With PreventInvoiceDateChanges set, any difference from the original
                        // raises 71734, filled with the plural Resource and singular Invoice
                        // captions.
                        if ((SmartDate)invoice.OriginalValues["InvoiceDate"].Value != invoice.InvoiceDate)
                        {
                            var messageErrorData = PageContentNameValueList.GetStrings("71734");
                            var resource = GetDescriptionCommand.GetCaptionDescription("PluralTitle", "Resource").Description;
                            var invoiceSing = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description;
                            var message = messageErrorData.GetPageContentValue("71734", resource, invoiceSing);

                            context.AddErrorResult(PrimaryProperty, message);
                        }
                    }
                    else // The InvoiceDate is editable
                    {
                        // If the PaymentDueDate set, check to make sure that the InvoiceDate does not occur after the PaymentDueDate
                        if (!invoice.PaymentDueDate.IsEmpty && invoice.InvoiceDate > invoice.PaymentDueDate)
                        {
                            // Repeats the ordering test of ValidatePaymentDueDate with the same
                            // message 71664, so the break is also reported on this rule's own
                            // primary property.
                            var messageErrorData = PageContentNameValueList.GetStrings("71664");
                            var description = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description;
                            var message = messageErrorData.GetPageContentValue("71664", description);

                            context.AddErrorResult(PrimaryProperty, message);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Checks only non-draft invoices; on a draft any format is accepted.
        /// </summary>
        class ValidateInvoiceFormat : CPBusinessRule
        {
            public ValidateInvoiceFormat(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode) : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode) => InputProperties = new List<IPropertyInfo> { primaryProperty };

            protected override void Execute(IRuleContext context)
            {
                var invoice = (InvoiceEntity)context.Target;

                // Invoice Format can only change if the Invoice is in DRAFT
                if (invoice.Status.Id != "D")
                {
                    // The original is compared with the Id converted to text, so the match
                    // succeeds only when OriginalValues stores this key as a string with the same
                    // characters.
                    if (!invoice.OriginalValues["InvoiceFormatId"].Value.Equals(invoice.InvoiceFormatId.Id.ToString()))
                    {
                        var messageErrorData = PageContentNameValueList.GetStrings("71661");
                        var description = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description;
                        var message = messageErrorData.GetPageContentValue("71661", description);

                        context.AddErrorResult(PrimaryProperty, message);
                    }
                }
            }
        }

        /// <summary>
        /// Freezes RemitToAddress outside draft; drafts are not checked.
        /// </summary>
        class ValidateRemitToAddress : CPBusinessRule
        {
            public ValidateRemitToAddress(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode) : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode) => InputProperties = new List<IPropertyInfo> { primaryProperty };

            protected override void Execute(IRuleContext context)
            {
                var invoice = (InvoiceEntity)context.Target;

                // The Remit To can only change if the Invoice is in DRAFT
                if (invoice.Status.Id != "D")
                {
                    // As in the format rule, the Id's string form is compared, so a boxed integer
                    // stored under RemitToAddress would never be equal to it.
                    if (!invoice.OriginalValues["RemitToAddress"].Value.Equals(invoice.RemitToAddress.Id.ToString()))
                    {
                        var messageErrorData = PageContentNameValueList.GetStrings("71661");
                        var description = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description;
                        var message = messageErrorData.GetPageContentValue("71661", description);

                        context.AddErrorResult(PrimaryProperty, message);
                    }
                }
            }
        }

        /// <summary>
        /// Allows posting-date edits on any draft. On a non-draft they are allowed only when
        /// AllowPostingDateChangeOnNonDraftInv is set.
        /// </summary>
        class ValidateInvoicePostingDate : CPBusinessRule
        {
            public ValidateInvoicePostingDate(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode) : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode) => InputProperties = new List<IPropertyInfo> { primaryProperty };

            protected override void Execute(IRuleContext context)
            {
                var invoice = (InvoiceEntity)context.Target;

                // The Posting Date of an Invoice that is not in DRAFT can only change when this is allowed
                if (invoice.Status.Id != "D"
                    && ((SmartDate)invoice.OriginalValues["InvoicePostingDate"].Value != invoice.InvoicePostingDate)
                    && (!invoice.AllowPostingDateChangeOnNonDraftInv))
                {
                    // All three conditions must hold to get here. Because && evaluates left to
                    // right and stops early, the original is never read for a draft.
                    var messageErrorData = PageContentNameValueList.GetStrings("71661");
                    var description = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description;
                    var message = messageErrorData.GetPageContentValue("71661", description);

                    context.AddErrorResult(PrimaryProperty, message);
                }
            }
        }

        /// <summary>
        /// Freezes UseAddress outside draft; drafts are not checked.
        /// </summary>
        class ValidateUseAddress : CPBusinessRule
        {
            public ValidateUseAddress(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode) : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode) => InputProperties = new List<IPropertyInfo> { primaryProperty };

            /// <summary>
            /// For non-draft invoices, OriginalValues must hold a boxed int under UseAddress,
            /// because unboxing to int rejects any other type. Drafts never reach that lookup.
            /// </summary>
            protected override void Execute(IRuleContext context)
            {
                var invoice = (InvoiceEntity)context.Target;

                // The Address Type can only change if the Invoice is in DRAFT
                if (invoice.Status.Id != "D"
                    && ((int)invoice.OriginalValues["UseAddress"].Value != invoice.UseAddress))
                {
                    var messageErrorData = PageContentNameValueList.GetStrings("71661");
                    var description = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description;
                    var message = messageErrorData.GetPageContentValue("71661", description);

                    context.AddErrorResult(PrimaryProperty, message);
                }
            }
        }

        /// <summary>
        /// Freezes Updates outside draft; drafts are not checked.
        /// </summary>
        class ValidateUpdates : CPBusinessRule
        {
            public ValidateUpdates(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode) : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode) => InputProperties = new List<IPropertyInfo> { primaryProperty };

            protected override void Execute(IRuleContext context)
            {
                var invoice = (InvoiceEntity)context.Target;

                // Updates can only change if the Invoice is in DRAFT
                if (invoice.Status.Id != "D")
                {
                    // Equals is called on the stored original, so the comparison follows the
                    // runtime type of that stored value, and that value must not be null.
                    if (!invoice.OriginalValues["Updates"].Value.Equals(invoice.Updates))
                    {
                        var messageErrorData = PageContentNameValueList.GetStrings("71661");
                        var description = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description;
                        var message = messageErrorData.GetPageContentValue("71661", description);

                        context.AddErrorResult(PrimaryProperty, message);
                    }
                }
            }
        }

        /// <summary>
        /// Freezes TimeTotal once the invoice is not a draft. The write-off time, expense,
        /// write-off expense and product total rules below do the same for their own keys, each
        /// with message 71661.
        /// </summary>
        class ValidateTimeTotal : CPBusinessRule
        {
            public ValidateTimeTotal(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode) : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode) => InputProperties = new List<IPropertyInfo> { primaryProperty };

            protected override void Execute(IRuleContext context)
            {
                var invoice = (InvoiceEntity)context.Target;

                // Status is tested first, so for a draft the && stops early and the decimal
                // unboxing of the original never runs.
                if (invoice.Status.Id != "D" && (decimal)invoice.OriginalValues["TimeTotal"].Value != invoice.TimeTotal)
                {
                    var messageErrorData = PageContentNameValueList.GetStrings("71661");
                    var description = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description;
                    var message = messageErrorData.GetPageContentValue("71661", description);

                    context.AddErrorResult(PrimaryProperty, message);
                }
            }
        }

        /// <summary>
        /// Applies the same non-draft freeze to WOTimeTotal.
        /// </summary>
        class ValidateWriteOffTimeTotal : CPBusinessRule
        {
            public ValidateWriteOffTimeTotal(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode) : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode) => InputProperties = new List<IPropertyInfo> { primaryProperty };

            protected override void Execute(IRuleContext context)
            {
                var invoice = (InvoiceEntity)context.Target;

                if (invoice.Status.Id != "D" && (decimal)invoice.OriginalValues["WOTimeTotal"].Value != invoice.WOTimeTotal)
                {
                    var messageErrorData = PageContentNameValueList.GetStrings("71661");
                    var description = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description;
                    var message = messageErrorData.GetPageContentValue("71661", description);

                    context.AddErrorResult(PrimaryProperty, message);
                }
            }
        }

        /// <summary>
        /// Applies the same non-draft freeze to ExpenseTotal.
        /// </summary>
        class ValidateExpenseTotal : CPBusinessRule
        {
            public ValidateExpenseTotal(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode) : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode) => InputProperties = new List<IPropertyInfo> { primaryProperty };

            protected override void Execute(IRuleContext context)
            {
                var invoice = (InvoiceEntity)context.Target;

                if (invoice.Status.Id != "D" && (decimal)invoice.OriginalValues["ExpenseTotal"].Value != invoice.ExpenseTotal)
                {
                    var messageErrorData = PageContentNameValueList.GetStrings("71661");
                    var description = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description;
                    var message = messageErrorData.GetPageContentValue("71661", description);

                    context.AddErrorResult(PrimaryProperty, message);
                }
            }
        }

        /// <summary>
        /// Applies the same non-draft freeze to WOExpenseTotal.
        /// </summary>
        class ValidateWriteOffExpenseTotal : CPBusinessRule
        {
            public ValidateWriteOffExpenseTotal(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode) : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode) => InputProperties = new List<IPropertyInfo> { primaryProperty };

            protected override void Execute(IRuleContext context)
            {
                var invoice = (InvoiceEntity)context.Target;

                if (invoice.Status.Id != "D" && (decimal)invoice.OriginalValues["WOExpenseTotal"].Value != invoice.WOExpenseTotal)
                {
                    var messageErrorData = PageContentNameValueList.GetStrings("71661");
                    var description = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description;
                    var message = messageErrorData.GetPageContentValue("71661", description);

                    context.AddErrorResult(PrimaryProperty, message);
                }
            }
        }

        /// <summary>
        /// Applies the same non-draft freeze to ProductTotal.
        /// </summary>
        class ValidateProductTotal : CPBusinessRule
        {
            public ValidateProductTotal(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode) : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode) => InputProperties = new List<IPropertyInfo> { primaryProperty };

            protected override void Execute(IRuleContext context)
            {
                var invoice = (InvoiceEntity)context.Target;

                if (invoice.Status.Id != "D" && (decimal)invoice.OriginalValues["ProductTotal"].Value != invoice.ProductTotal)
                {
                    var messageErrorData = PageContentNameValueList.GetStrings("71661");
                    var description = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description;
                    var message = messageErrorData.GetPageContentValue("71661", description);

                    context.AddErrorResult(PrimaryProperty, message);
                }
            }
        }

        partial class ValidateWriteOffProductTotal : CPBusinessRule
        {
            /// <summary>
            /// Built like the other rules: the page content ID, caption and API error code go to
            /// CPBusinessRule, and the primary property becomes the only CSLA input property.
            /// </summary>
            public ValidateWriteOffProductTotal(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode) : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode) => InputProperties = new List<IPropertyInfo> { primaryProperty };
        }
    }
}
