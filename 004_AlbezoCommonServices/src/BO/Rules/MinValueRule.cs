/*
 * Adds an error to the primary property when its value is below a minimum of type T. The rule
 * stores the message id and an optional .NET format string used to show the minimum. The final
 * constructor stores these values, adds them to the RuleUri and lists the primary property as the
 * only input. Execute converts the value to T and compares it with the minimum. On failure it
 * fills the page content message with the caption and the formatted minimum, either at once or in
 * an async callback that then completes the context.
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
    /// Adds the minimum-value error message when the property's value is below the minimum.
    /// </summary>
    public class MinValueRule<T> : CPBusinessRule where T : IComparable
    {
        /// <summary>
        /// The message id used when the caller gives none.
        /// </summary>
        private const string DefaultPagecontentid = "60059";

        public T MinValue { get; private set; }
        public string ValueType { get; private set; }
        public string Format { get; private set; }

        /// <summary>
        /// Every overload forwards to the last constructor and supplies the default id, an empty
        /// format or the default error code where they are not given.
        /// </summary>
        public MinValueRule(IPropertyInfo primaryProperty, string fieldCaption, T minValue) :
            this(primaryProperty, fieldCaption, DefaultPagecontentid, minValue, string.Empty, API_ERROR_CODE)
        {
        }

        public MinValueRule(IPropertyInfo primaryProperty, string fieldCaption, T minValue, string format) :
            this(primaryProperty, fieldCaption, DefaultPagecontentid, minValue, format, API_ERROR_CODE)
        {
        }

        public MinValueRule(IPropertyInfo primaryProperty, string fieldCaption, string pageContentId, T minValue) :
            this(primaryProperty, fieldCaption, pageContentId, minValue, string.Empty, API_ERROR_CODE)
        {
        }

        public MinValueRule(IPropertyInfo primaryProperty, string fieldCaption, T minValue, int apiErrorCode) :
            this(primaryProperty, fieldCaption, DefaultPagecontentid, minValue, string.Empty, apiErrorCode)
        {
        }

        public MinValueRule(IPropertyInfo primaryProperty, string fieldCaption, T minValue, string format, int apiErrorCode) :
            this(primaryProperty, fieldCaption, DefaultPagecontentid, minValue, format, apiErrorCode)
        {
        }

        public MinValueRule(IPropertyInfo primaryProperty, string fieldCaption, string pageContentId, T minValue, int apiErrorCode) :
            this(primaryProperty, fieldCaption, pageContentId, minValue, string.Empty, apiErrorCode)
        {
        }

        public MinValueRule(IPropertyInfo primaryProperty, string fieldCaption, string pageContentId, T minValue, string format, int apiErrorCode = API_ERROR_CODE) :
            base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
        {
            MinValue = minValue;
            // The full name of T, which is also recorded in the rule URI.
            ValueType = typeof(T).FullName;
            Format = format;

            // The limit, its type and its format make the rule URI distinct for each setting.
            this.RuleUri.AddQueryParameter("MinValue", MinValue.ToString());
            this.RuleUri.AddQueryParameter("ValueType", ValueType);
            this.RuleUri.AddQueryParameter("Format", Format);

            // The primary property is the only input, so Execute can read it from
            // InputPropertyValues.
            InputProperties = new List<IPropertyInfo> { primaryProperty };
        }


        protected override void Execute(IRuleContext context)
        {
            // Only a value below the limit breaks the rule (no value counts as the type's default).
            var value = context.InputPropertyValues[PrimaryProperty];
            // With an int T and a minimum of 1, a value of 0 gives a negative CompareTo and an
            // error. A null value becomes default(T), which is 0, so it fails too, and a minimum
            // above zero then acts as a required check. A value that Convert.ChangeType cannot
            // convert throws.
            if ((value == null ? default(T) : (T)Convert.ChangeType(value, typeof(T))).CompareTo(MinValue) >= 0)
                return;
            if (!IsAsync)
            {
                var values = PageContentNameValueList.GetStrings(PageContentId);
                // A format of "0.00" builds the pattern "{0:0.00}" from the doubled-brace
                // template, so a minimum of 5 shows as 5.00 in the current culture. An empty
                // format uses ToString.
                string minValue = string.IsNullOrEmpty(Format) ? MinValue.ToString() : string.Format(string.Format("{{0:{0}}}", Format), MinValue);
                // The message text is filled with the field caption and the shown minimum, in that
                // order.
                string message = values.GetPageContentValue(PageContentId, FieldCaption, minValue);
                context.AddErrorResult(PrimaryProperty, message);
            }
            else
            {
                // The async form fetches the strings and builds the same message inside the
                // callback.
                PageContentNameValueList.GetStringsAsync((o, e) =>
                    {
                        // A failed lookup adds the exception's message as an error on the object,
                        // not on the property.
                        if (e.Error != null)
                            context.AddErrorResult(e.Error.Message);
                        else
                        {
                            var values = e.Object;
                            string minValue = string.IsNullOrEmpty(Format) ? MinValue.ToString() : string.Format(string.Format("{{0:{0}}}", Format), MinValue);
                            string message = values.GetPageContentValue(PageContentId, FieldCaption, minValue);
                            context.AddErrorResult(PrimaryProperty, message);
                        }
                        // Completes after either outcome so the async rule ends.
                        context.Complete();
                    }, PageContentId);
            }
        }
    }
}
