/*
 * Adds an error to the primary property when its value is above a maximum of type T. The rule
 * stores the message id and an optional .NET format string used to show the maximum. The final
 * constructor records these as properties and as RuleUri query parameters and lists the primary
 * property as the only input. Execute converts the value to T and compares it with the maximum. On
 * failure it builds the message from page content with the caption and the formatted maximum,
 * either directly or in an async callback that also completes the context.
 */
using System;
using System.Collections.Generic;
using Albezo.CommonServices.BO.Globalization;
using Csla.Core;
using Csla.Rules;
using Csla;

namespace Albezo.CommonServices.BO.Rules
{
    /// <summary>
    /// Adds the maximum-value error message when the property's value is above the maximum.
    /// </summary>
    public class MaxValueRule<T>: CPBusinessRule where T: IComparable
    {
        /// <summary>
        /// The message id used when the caller gives none.
        /// </summary>
        private const string DefaultPagecontentid = "60058";

        public T MaxValue { get; private set; }
        /// <summary>
        /// The full name of T, kept so the rule URI names the type of the limit.
        /// </summary>
        public string ValueType { get; private set; }
        /// <summary>
        /// A .NET format string for the maximum in the message. Empty means ToString is used.
        /// </summary>
        public string Format { get; private set; }

        /// <summary>
        /// Every overload forwards to the last constructor and fills in the default id, an empty
        /// format or the default error code where they are not given.
        /// </summary>
        public MaxValueRule(IPropertyInfo primaryProperty, string fieldCaption, T maxValue) :
            this(primaryProperty, fieldCaption, DefaultPagecontentid, maxValue, string.Empty, API_ERROR_CODE)
        {
        }

        public MaxValueRule(IPropertyInfo primaryProperty, string fieldCaption, T maxValue, string format) : 
            this(primaryProperty, fieldCaption, DefaultPagecontentid, maxValue, format, API_ERROR_CODE)
        {
        }

        public MaxValueRule(IPropertyInfo primaryProperty, string fieldCaption, string pageContentId, T maxValue) :
            this(primaryProperty, fieldCaption, pageContentId, maxValue, string.Empty, API_ERROR_CODE)
        {
        }

        public MaxValueRule(IPropertyInfo primaryProperty, string fieldCaption, T maxValue, int apiErrorCode) :
            this(primaryProperty, fieldCaption, DefaultPagecontentid, maxValue, string.Empty, apiErrorCode)
        {
        }

        public MaxValueRule(IPropertyInfo primaryProperty, string fieldCaption, T maxValue, string format, int apiErrorCode) :
            this(primaryProperty, fieldCaption, DefaultPagecontentid, maxValue, format, apiErrorCode)
        {
        }

        public MaxValueRule(IPropertyInfo primaryProperty, string fieldCaption, string pageContentId, T maxValue, int apiErrorCode) :
            this(primaryProperty, fieldCaption, pageContentId, maxValue, string.Empty, apiErrorCode)
        {
        }

        public MaxValueRule(IPropertyInfo primaryProperty, string fieldCaption, string pageContentId, T maxValue, string format, int apiErrorCode = API_ERROR_CODE) : 
            base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
        {
            MaxValue = maxValue;
            ValueType = typeof(T).FullName;
            Format = format;

            // The limit, its type and its format go into the rule URI, so rules with different
            // limits on one property stay distinct.
            this.RuleUri.AddQueryParameter("MaxValue", MaxValue.ToString());
            this.RuleUri.AddQueryParameter("ValueType", ValueType);
            this.RuleUri.AddQueryParameter("Format", Format);

            // The primary property is the only input, which Execute reads from
            // InputPropertyValues.
            InputProperties = new List<IPropertyInfo> { primaryProperty };
        }

        protected override void Execute(IRuleContext context)
        {
            // Only a value above the limit breaks the rule (no value counts as the type's default).
            var value = context.InputPropertyValues[PrimaryProperty];
            // Convert.ChangeType lets the property's type differ from T. For example, an int value
            // of 150 against a decimal maximum of 100 becomes 150m, CompareTo is positive, and an
            // error is added. A value of 100 gives 0 and returns. A value that cannot be converted
            // throws.
            if ((value == null ? default(T) : (T)Convert.ChangeType(value, typeof(T))).CompareTo(MaxValue) <= 0)
                return;
            if (!IsAsync)
            {
                var values = PageContentNameValueList.GetStrings(PageContentId);
                // A format of "N2" builds the pattern "{0:N2}", because doubled braces are literal
                // braces. Under the current culture this shows a maximum of 1234.5 as, for
                // example, 1,234.50.
                string maxValue = string.IsNullOrEmpty(Format) ? MaxValue.ToString() : string.Format(string.Format("{{0:{0}}}", Format), MaxValue);
                // The message text is filled with the field caption and the shown maximum, in that
                // order.
                string message = values.GetPageContentValue(PageContentId, FieldCaption, maxValue);
                context.AddErrorResult(PrimaryProperty, message);
            }
            else
            {
                // The async form fetches the strings and repeats the formatting inside the
                // callback.
                PageContentNameValueList.GetStringsAsync((o, e) =>
                    {
                        // A failed lookup adds the exception's message as an object-level error.
                        if (e.Error != null)
                            context.AddErrorResult(e.Error.Message);
                        else
                        {
                            var values = e.Object;
                            string maxValue = string.IsNullOrEmpty(Format) ? MaxValue.ToString() : string.Format(string.Format("{{0:{0}}}", Format), MaxValue);
                            string message = values.GetPageContentValue(PageContentId, FieldCaption, maxValue);
                            context.AddErrorResult(PrimaryProperty, message);
                        }
                        // Completes after either outcome, which ends the async rule.
                        context.Complete();
                    }, PageContentId);
            }
        }
    }
}
