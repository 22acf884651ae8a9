/*
 * Performs a coarse check of an e-mail-like property by looking only at the positions of "@" and
 * ".". It reports one of three localized messages, chosen by which check fails. Both constructors
 * pass an empty page-content key and caption to the base and register the primary property as the
 * only input, while the message keys are fixed in Execute. Null or empty values pass. The sync and
 * async paths run the same ordered checks, the async one inside the lookup callback, which then
 * completes the context.
 */
using Csla.Core;
using Csla.Rules;
using System;
using System.Collections.Generic;

namespace Albezo.CommonServices.BO.Rules
{
    public class ValidateEmailRule : CPBusinessRule
    {
        public ValidateEmailRule(IPropertyInfo primaryProperty)
            : base(primaryProperty, string.Empty, string.Empty, API_ERROR_CODE)
        {
            this.InputProperties = new List<IPropertyInfo> { primaryProperty };
        }

        public ValidateEmailRule(IPropertyInfo primaryProperty, int apiErrorCode)
            : base(primaryProperty, string.Empty, string.Empty, apiErrorCode)
        {
            this.InputProperties = new List<IPropertyInfo> { primaryProperty };
        }

        protected override void Execute(IRuleContext context)
        {
            string message = string.Empty;
            // Convert.ToString turns null into an empty string, so null and "" both skip
            // validation.
            string email = Convert.ToString(context.InputPropertyValues[this.PrimaryProperty]);

            if (!string.IsNullOrEmpty(email))
            {
                if (!IsAsync)
                {
                    var pagecontent =
                        Globalization.PageContentNameValueList.GetStrings(new[] { "90476", "90477", "90478" });
                    int indexOne = email.IndexOf("@");
                    int indexTwo = email.IndexOf(".");
                    // The both-missing case has to be tested first; otherwise "abc" would get the
                    // missing-@ message instead.
                    if (indexOne == -1 && indexTwo == -1)
                    {
                        message = pagecontent.GetPageContentValue("90478", this.FieldCaption);
                        context.AddErrorResult(this.PrimaryProperty, message);
                        // Returning ends the rule at the first failing check.
                        return;
                    }
                    else if (indexOne == -1)
                    {
                        message = pagecontent.GetPageContentValue("90476", this.FieldCaption);
                        context.AddErrorResult(this.PrimaryProperty, message);
                        return;
                    }
                    else if (indexTwo == -1)
                    {
                        message = pagecontent.GetPageContentValue("90477", this.FieldCaption);
                        context.AddErrorResult(this.PrimaryProperty, message);
                        return;
                    }
                    else if (indexOne > email.LastIndexOf("."))
                    {
                        message = pagecontent.GetPageContentValue("90478", this.FieldCaption);
                        context.AddErrorResult(this.PrimaryProperty, message);
                        return;
                    }
                }
                else
                {
                    // The callback repeats the checks in the same order; the else-if chain adds at
                    // most one error before Complete runs.
                    Globalization.PageContentNameValueList.GetStringsAsync(
                        (o, e) =>
                        {
                            if (e.Error != null)
                            {
                                context.AddErrorResult(e.Error.Message);
                            }
                            else
                            {
                                var pagecontent = e.Object;
                                int indexOne = email.IndexOf("@");
                                int indexTwo = email.IndexOf(".");
                                if (indexOne == -1 && indexTwo == -1)
                                {
                                    message = pagecontent.GetPageContentValue("90478", this.FieldCaption);
                                    context.AddErrorResult(this.PrimaryProperty, message);
                                }
                                else if (indexOne == -1)
                                {
                                    message = pagecontent.GetPageContentValue("90476", this.FieldCaption);
                                    context.AddErrorResult(this.PrimaryProperty, message);
                                }
                                else if (indexTwo == -1)
                                {
                                    message = pagecontent.GetPageContentValue("90477", this.FieldCaption);
                                    context.AddErrorResult(this.PrimaryProperty, message);
                                }
                                else if (indexOne > email.LastIndexOf("."))
                                {
                                    message = pagecontent.GetPageContentValue("90478", this.FieldCaption);
                                    context.AddErrorResult(this.PrimaryProperty, message);
                                }
                            }

                            // Runs after a lookup error, an added error or a passing value alike.
                            context.Complete();
                        }, new[] { "90476", "90477", "90478" });
                }
            }
            else
            {
                // Empty input ends the rule here with no result.
                context.Complete();
            }
        }
    }
}
