/*
 * Checks that two date properties stand in a set order and adds an error to the primary property
 * when they do not. The constructor records the two properties, their captions and the comparison,
 * lists both properties as inputs, and marks each one that is not the primary property as
 * affected. Execute reads both SmartDate values from the rule context and passes when both are
 * empty. Otherwise it decides the error by the comparison and builds the message from page
 * content, either directly or through the async fetch.
 */
using Albezo.CommonServices.BO.Globalization;
using Csla;
using Csla.Core;
using Csla.Rules;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Albezo.CommonServices.BO.Rules
{
    public class DateCompareRule : CPBusinessRule
    {
        /// <summary>
        /// The order To must have relative to From: GT means To is after From, GE means To is on or
        /// after From, and EQ means the same date.
        /// </summary>
        public enum Comparison { GT, GE, EQ }
        /// <summary>
        /// The message id used when the caller gives none.
        /// </summary>
        private const string DefaultPagecontentid = "61005";

        public IPropertyInfo CompareFrom { get; private set; }
        public string CompareFromFieldCaption { get; private set; }

        public IPropertyInfo CompareTo { get; private set; }
        public string CompareToFieldCaption { get; private set; }

        public Comparison DateComparison { get; private set; }

        /// <summary>
        /// The form that takes a message id; the error code takes its default.
        /// </summary>
        public DateCompareRule(IPropertyInfo primaryProperty, IPropertyInfo compareFrom, string compareFromFieldCaption, IPropertyInfo compareTo, string compareToFieldCaption, Comparison comparison, string pageContentId) :
            this(primaryProperty, compareFrom, compareFromFieldCaption, compareTo, compareToFieldCaption, comparison, pageContentId, API_ERROR_CODE)
        {
        }

        /// <summary>
        /// The form that takes an error code; the message id falls back to the default.
        /// </summary>
        public DateCompareRule(IPropertyInfo primaryProperty, IPropertyInfo compareFrom, string compareFromFieldCaption, IPropertyInfo compareTo, string compareToFieldCaption, Comparison comparison, int apiErrorCode) :
            this(primaryProperty, compareFrom, compareFromFieldCaption, compareTo, compareToFieldCaption, comparison, DefaultPagecontentid, apiErrorCode)
        {
        }

        /// <summary>
        /// All other constructors end here. The captions are stored for the message only, while the
        /// base gets an empty field caption.
        /// </summary>
        public DateCompareRule(IPropertyInfo primaryProperty, IPropertyInfo compareFrom, string compareFromFieldCaption, IPropertyInfo compareTo, string compareToFieldCaption, Comparison comparison, string pageContentId = DefaultPagecontentid, int apiErrorCode = API_ERROR_CODE) :
            base(primaryProperty, pageContentId, string.Empty, apiErrorCode)
        {
            this.CompareFromFieldCaption = compareFromFieldCaption;
            this.CompareToFieldCaption = compareToFieldCaption;

            CompareFrom = compareFrom;
            // Name is read during construction, so compareFrom and compareTo must not be null.
            this.RuleUri.AddQueryParameter("CompareFrom", CompareFrom.Name);
            CompareTo = compareTo;
            this.RuleUri.AddQueryParameter("CompareTo", CompareTo.Name);

            DateComparison = comparison;
            this.RuleUri.AddQueryParameter("DateComparison", DateComparison.ToString());

            // Both dates reach Execute through context.InputPropertyValues, which is filled from
            // this list.
            InputProperties = new List<IPropertyInfo> { compareFrom, compareTo };
            // Each compared property that is not the primary property is added to
            // AffectedProperties as well.
            if (primaryProperty != compareFrom)
                AffectedProperties.Add(compareFrom);
            if (primaryProperty != compareTo)
                AffectedProperties.Add(compareTo);
        }

        protected override void Execute(IRuleContext context)
        {
            bool isError = false;

            // The casts require both properties to hold SmartDate values.
            SmartDate from = (SmartDate)(context.InputPropertyValues[CompareFrom]);
            SmartDate to = (SmartDate)(context.InputPropertyValues[CompareTo]);

            // Two empty dates pass, so an unset range is valid. One empty date with the other set
            // fails under every comparison.
            if (from.IsEmpty && to.IsEmpty)
            {
                context.Complete();
                return;
            }

            switch (DateComparison)
            {
                case Comparison.GT:
                    // With both dates on the same day, GT fails because from >= to holds, while GE
                    // and EQ pass.
                    isError = from.IsEmpty || to.IsEmpty || from >= to;
                    break;
                case Comparison.GE:
                    isError = from.IsEmpty || to.IsEmpty || from > to;
                    break;
                case Comparison.EQ:
                    isError = from.IsEmpty || to.IsEmpty || from != to;
                    break;
            }

            if (isError)
            {
                // A synchronous rule reads the strings at once. An async rule fetches them and
                // finishes in the callback.
                if (!IsAsync)
                {
                    var values = PageContentNameValueList.GetStrings(PageContentId);
                    // The message text is filled with the two captions and the comparison name,
                    // such as "GE".
                    string message = values.GetPageContentValue(PageContentId, CompareFromFieldCaption, CompareToFieldCaption, DateComparison.ToString());
                    context.AddErrorResult(PrimaryProperty, message);
                }
                else
                {
                    PageContentNameValueList.GetStringsAsync((o, e) =>
                    {
                        // A failed lookup adds the exception's message as an error on the object,
                        // not on the property.
                        if (e.Error != null)
                            context.AddErrorResult(e.Error.Message);
                        else
                        {
                            var values = e.Object;
                            string message = values.GetPageContentValue(PageContentId, CompareFromFieldCaption, CompareToFieldCaption, DateComparison.ToString());
                            context.AddErrorResult(PrimaryProperty, message);
                        }
                        // Complete runs after either outcome, which ends the async rule.
                        context.Complete();
                    }, PageContentId);
                }
            }
            else
                context.Complete();            
        }
    }
}
