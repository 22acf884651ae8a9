/*
 * Marks a Guid property as broken when it holds no value or Guid.Empty, with a page content
 * message filled by the field caption. Unlike the other rules, Execute reads the value by name
 * from the target object through CPUtilities.CallByName, not from the rule context's input values.
 * It throws when that value's type, as Utilities.GetPropertyType resolves it, is not Guid. The
 * message lookup is synchronous or, for an async rule, runs in a callback that completes the
 * context.
 */
using System;
using System.Collections.Generic;
using Albezo.CommonServices.BO.Globalization;
using Csla.Core;
using Csla.Rules;
using Csla;

namespace Albezo.CommonServices.BO.Rules
{
    public class GuidRequiredRule : CPBusinessRule
    {
        /// <summary>
        /// The message id used when the caller gives none.
        /// </summary>
        private const string DefaultPagecontentid = "60055";

        public GuidRequiredRule(IPropertyInfo primaryProperty, string fieldCaption, string pageContentId) :
            this(primaryProperty, fieldCaption, pageContentId, API_ERROR_CODE)
        {
        }

        /// <summary>
        /// The form that takes an error code; the message id falls back to the default.
        /// </summary>
        public GuidRequiredRule(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode) :
            this(primaryProperty, fieldCaption, DefaultPagecontentid, apiErrorCode)
        {
        }

        public GuidRequiredRule(IPropertyInfo primaryProperty, string fieldCaption, string pageContentId = DefaultPagecontentid, int apiErrorCode = API_ERROR_CODE) :
            base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
        {
            // The primary property is listed as input even though Execute reads the value from the
            // target object.
            InputProperties = new List<IPropertyInfo> { primaryProperty };
        }


        protected override void Execute(IRuleContext context)
        {
            // Reads the property's current value directly from the target object by its name.
            var value = CPUtilities.CallByName(context.Target, PrimaryProperty.Name, CallType.Get);
            // A value of any other type is treated as misuse and throws a plain Exception instead
            // of adding a broken rule. A null value skips this check.
            if (value != null && !Utilities.GetPropertyType(value.GetType()).Equals(typeof (Guid)))
                throw new Exception("Invalid use of the GuidRequiredRule");

            // Null and Guid.Empty both count as a missing value.
            if (value == null || value.Equals(Guid.Empty))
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
                        // A failed lookup adds the exception's message as an object-level error.
                        if (e.Error != null)
                            context.AddErrorResult(e.Error.Message);
                        else
                        {
                            var values = e.Object;
                            string message = values.GetPageContentValue(PageContentId, FieldCaption);

                            context.AddErrorResult(PrimaryProperty, message);
                        }
                        // Completes after either outcome so the async rule ends.
                        context.Complete();
                    }, PageContentId);
                }
            }
            else
                context.Complete();
        }

    }
}
