/*
 * Fails a property whose string form is longer than a configured maximum and reports a localized
 * message that includes that maximum. The shorter overloads fill in the default page-content key,
 * an empty format or the default API error code. All of them reach one full constructor that
 * stores the limit and format, records both in the rule URI and registers the primary property as
 * input. Execute compares lengths and, on failure, fetches the message either synchronously or
 * through an async lookup whose callback completes the context.
 */
using Csla.Core;
using Csla.Rules;
using System;
using System.Collections.Generic;

namespace Albezo.CommonServices.BO.Rules
{
    public class StringMaxLengthRule : CPBusinessRule
    {
        /// <summary>
        /// Page-content key used by the overloads that take no pageContentId.
        /// </summary>
        private const string DefaultPagecontentid = "60056";

        public StringMaxLengthRule(IPropertyInfo primaryProperty, string fieldCaption, int maxLength) 
            : this(primaryProperty, fieldCaption, DefaultPagecontentid, maxLength, string.Empty, API_ERROR_CODE)
        {

        }
        public StringMaxLengthRule(IPropertyInfo primaryProperty, string fieldCaption, string pageContentId, int maxLength) 
            : this(primaryProperty, fieldCaption, pageContentId, maxLength, string.Empty, API_ERROR_CODE)
        {

        }
        public StringMaxLengthRule(IPropertyInfo primaryProperty, string fieldCaption, int maxLength, string format) 
            : this(primaryProperty, fieldCaption, DefaultPagecontentid, maxLength, format, API_ERROR_CODE)
        {

        }

        public StringMaxLengthRule(IPropertyInfo primaryProperty, string fieldCaption, int maxLength, int apiErrorCode) 
            : this(primaryProperty, fieldCaption, DefaultPagecontentid, maxLength, string.Empty, apiErrorCode)
        {

        }

        public StringMaxLengthRule(IPropertyInfo primaryProperty, string fieldCaption, string pageContentId, int maxLength, int apiErrorCode) 
            : this(primaryProperty, fieldCaption, pageContentId, maxLength, string.Empty, apiErrorCode)
        {

        }

        public StringMaxLengthRule(IPropertyInfo primaryProperty, string fieldCaption, int maxLength, string format, int apiErrorCode) 
            : this(primaryProperty, fieldCaption, DefaultPagecontentid, maxLength, format, apiErrorCode)
        {

        }

        public StringMaxLengthRule(IPropertyInfo primaryProperty, string fieldCaption, string pageContentId, int maxLength, string format, int apiErrorCode = API_ERROR_CODE) 
            : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
        {
            this.MaxLength = maxLength;
            this.Format = format;
            this.RuleUri.AddQueryParameter("MaxLength", MaxLength.ToString());
            // Both settings go into the rule URI, so rules with different limits or formats on one
            // property stay distinct.
            this.RuleUri.AddQueryParameter("Format", Format);
            this.InputProperties = new List<IPropertyInfo> { primaryProperty };
        }

        public int MaxLength { get; private set; }
        public string Format { get; private set; }

        protected override void Execute(IRuleContext context)
        {
            Object value = context.InputPropertyValues[this.PrimaryProperty];

            // Null always passes, and the limit is inclusive: with MaxLength 50, a 50-character
            // value passes and a 51-character one fails. Non-string values are measured by their
            // ToString text.
            if (value != null && value.ToString().Length > MaxLength)
            {
                if (!IsAsync)
                {
                    var pagecontent =
                        Globalization.PageContentNameValueList.GetStrings(new[] {this.PageContentId});
                    // Format applies to the limit itself: with Format "N0" and MaxLength 1000 the
                    // message receives "1,000" under an en-US culture, and with no format it
                    // receives "1000".
                    var messageMaxLength = string.IsNullOrEmpty(Format) ? MaxLength.ToString() : MaxLength.ToString(Format);
                    string errorMessage = pagecontent.GetPageContentValue(this.PageContentId, FieldCaption, messageMaxLength);

                    context.AddErrorResult(this.PrimaryProperty, errorMessage);
                }
                else
                {
                    // The callback reports a lookup failure as an error with no property,
                    // otherwise the property error, and calls Complete last in both cases.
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
                                // Same formatting as the synchronous path, so both paths produce
                                // identical message text.
                                var messageMaxLength = string.IsNullOrEmpty(Format) ? MaxLength.ToString() : MaxLength.ToString(Format);
                                string errorMessage = pagecontent.GetPageContentValue(PageContentId, FieldCaption, messageMaxLength);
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
