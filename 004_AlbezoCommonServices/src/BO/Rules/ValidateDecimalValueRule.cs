/*
 * Fails a nullable decimal property whose value falls outside an inclusive range and reports a
 * localized message that includes both bounds. The two shorter constructors pass an empty field
 * caption and forward to the full one. That constructor stores the bounds, records them in the
 * rule URI and registers the primary property as input. Execute checks the range and fetches the
 * message synchronously or through an async lookup that completes the context in its callback.
 */
using Csla.Core;
using Csla.Rules;
using System;
using System.Collections.Generic;

namespace Albezo.CommonServices.BO.Rules
{
    public class ValidateDecimalValueRule : CPBusinessRule
    {
        /// <summary>
        /// These overloads give the message an empty caption; only the full constructor accepts
        /// one.
        /// </summary>
        public ValidateDecimalValueRule(IPropertyInfo primaryProperty, string pageContentId, decimal minValue, decimal maxValue, int apiErrorCode) 
            : this(primaryProperty, string.Empty, pageContentId, minValue, maxValue, apiErrorCode)
        {

        }
        public ValidateDecimalValueRule(IPropertyInfo primaryProperty, string pageContentId, decimal minValue, decimal maxValue) 
            : this(primaryProperty, string.Empty, pageContentId, minValue, maxValue, API_ERROR_CODE)
        {

        }

        public ValidateDecimalValueRule(IPropertyInfo primaryProperty, string fieldCaption, string pageContentId, decimal minValue, decimal maxValue, int apiErrorCode = API_ERROR_CODE) 
            : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
        {
            // Nothing checks that minValue is not above maxValue; if it is, every non-null value
            // fails the range test.
            this.MinValue = minValue;
            this.MaxValue = maxValue;
            this.RuleUri.AddQueryParameter("MinValue", MinValue.ToString());
            this.RuleUri.AddQueryParameter("MaxValue", MaxValue.ToString());
            this.InputProperties = new List<IPropertyInfo> { primaryProperty };
        }

        public decimal MinValue { get; private set; }
        public decimal MaxValue { get; private set; }

        protected override void Execute(IRuleContext context)
        {
            // The unboxing cast needs the property to hold a decimal or null; a boxed int or
            // double here throws InvalidCastException.
            Decimal? value = (Decimal?)context.InputPropertyValues[this.PrimaryProperty];

            // Both bounds are inclusive: with MinValue 1 and MaxValue 10, values 1 and 10 pass
            // while 0.99 and 10.01 fail; null passes.
            if (value != null && (value < MinValue || value > MaxValue))
            {
                if (!IsAsync)
                {
                    var pagecontent = Globalization.PageContentNameValueList.GetStrings(new[] {this.PageContentId});
                    // Bounds are passed in their default ToString form, so the decimal separator
                    // follows the current culture.
                    string errorMessage = pagecontent.GetPageContentValue(this.PageContentId, this.FieldCaption, MinValue.ToString(), MaxValue.ToString());
                    context.AddErrorResult(this.PrimaryProperty, errorMessage);
                }
                else
                {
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
                                // Same arguments as the synchronous path, so both produce the same
                                // message.
                                string errorMessage = pagecontent.GetPageContentValue(PageContentId, FieldCaption, MinValue.ToString(), MaxValue.ToString());
                                context.AddErrorResult(this.PrimaryProperty, errorMessage);
                            }
                            context.Complete();
                        }, new[] {PageContentId});
                }
            }
            else
            {
                context.Complete();
            }
        }
    }
}
