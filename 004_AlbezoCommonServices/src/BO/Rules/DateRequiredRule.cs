/*
 * Marks a SmartDate property as broken when its date is empty, using page content text filled with
 * the field caption as the message. Every constructor ends in the four-argument one, which passes
 * the id, caption and error code to the base and lists the property as the rule's only input. The
 * message is fetched directly or, for an async rule, through GetStringsAsync, whose callback
 * completes the context.
 */
using System;
using System.Collections.Generic;
using Albezo.CommonServices.BO.Globalization;
using Csla.Core;
using Csla.Rules;
using Csla;

namespace Albezo.CommonServices.BO.Rules
{
    public class DateRequiredRule : CPBusinessRule
    {
        /// <summary>
        /// The message id used when the caller gives none.
        /// </summary>
        private const string DEFAULT_PAGECONTENTID = "62621";

        public DateRequiredRule(IPropertyInfo primaryProperty, string fieldCaption) :
            this(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, API_ERROR_CODE)
        {
        }

        /// <summary>
        /// Takes the caption before the id, then passes them to the last constructor in that
        /// constructor's order of id before caption.
        /// </summary>
        public DateRequiredRule(IPropertyInfo primaryProperty, string fieldCaption, string pageContentId) :
            this(primaryProperty, pageContentId, fieldCaption, API_ERROR_CODE)
        {
        }

        public DateRequiredRule(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode) :
            this(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, apiErrorCode)
        {
        }

        public DateRequiredRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode) :
            base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
        {
            // The primary property is the only input, so Execute can read it from
            // InputPropertyValues.
            InputProperties = new List<IPropertyInfo> { primaryProperty };
        }

        protected override void Execute(IRuleContext context)
        {
            // The value must be a SmartDate. An empty SmartDate breaks the rule, and any set date
            // completes at once.
            if (((SmartDate)(context.InputPropertyValues[PrimaryProperty])).IsEmpty)
            {
                if (!IsAsync)
                {
                    var values = PageContentNameValueList.GetStrings(PageContentId);
                    string message = values.GetPageContentValue(PageContentId, FieldCaption);
                    context.AddErrorResult(PrimaryProperty, message);
                }
                else
                {
                    PageContentNameValueList.GetStringsAsync((o, e) =>
                    {
                        // A failed lookup adds the exception's message as an object-level error in
                        // place of the field message.
                        if (e.Error != null)
                            context.AddErrorResult(e.Error.Message);
                        else
                        {
                            var values = e.Object;
                            string message = values.GetPageContentValue(PageContentId, FieldCaption);
                            context.AddErrorResult(PrimaryProperty, message);
                        }
                        // Completes after both outcomes so the async rule ends.
                        context.Complete();
                    }, PageContentId);
                }
            }
            else
                context.Complete();
        }
    }
}
