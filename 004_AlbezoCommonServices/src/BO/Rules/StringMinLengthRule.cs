/*
 * Fails a property whose string form is shorter than a configured minimum and reports a localized
 * message that includes that minimum. The shorter overloads supply the default page-content key,
 * an empty format or the default API error code. They forward to one full constructor that stores
 * the limit and format, records both in the rule URI and registers the primary property as input.
 * Execute compares lengths and fetches the message synchronously or through an async lookup whose
 * callback adds the error and completes the context.
 */
using Csla.Core;
using Csla.Rules;
using System;
using System.Collections.Generic;

namespace Albezo.CommonServices.BO.Rules
{
    public class StringMinLengthRule : CPBusinessRule
    {
        /// <summary>
        /// Page-content key used by the overloads that take no pageContentId.
        /// </summary>
        private const string DefaultPagecontentid = "60057";

        public StringMinLengthRule(IPropertyInfo primaryProperty, string fieldCaption, int minLength) 
            : this(primaryProperty, fieldCaption, DefaultPagecontentid, minLength, string.Empty, API_ERROR_CODE)
        {

        }
        public StringMinLengthRule(IPropertyInfo primaryProperty, string fieldCaption, string pageContentId, int minLength) 
            : this(primaryProperty, fieldCaption, pageContentId, minLength, string.Empty, API_ERROR_CODE)
        {

        }
        public StringMinLengthRule(IPropertyInfo primaryProperty, string fieldCaption, int minLength, string format) 
            : this(primaryProperty, fieldCaption, DefaultPagecontentid, minLength, format, API_ERROR_CODE)
        {

        }

        public StringMinLengthRule(IPropertyInfo primaryProperty, string fieldCaption, int minLength, int apiErrorCode) 
            : this(primaryProperty, fieldCaption, DefaultPagecontentid, minLength, string.Empty, apiErrorCode)
        {

        }

        public StringMinLengthRule(IPropertyInfo primaryProperty, string fieldCaption, string pageContentId, int minLength, int apiErrorCode) 
            : this(primaryProperty, fieldCaption, pageContentId, minLength, string.Empty, apiErrorCode)
        {

        }

        public StringMinLengthRule(IPropertyInfo primaryProperty, string fieldCaption, int minLength, string format, int apiErrorCode) 
            : this(primaryProperty, fieldCaption, DefaultPagecontentid, minLength, format, apiErrorCode)
        {

        }

        public StringMinLengthRule(IPropertyInfo primaryProperty, string fieldCaption, string pageContentId, int minLength, string format, int apiErrorCode = API_ERROR_CODE) 
            : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
        {
            this.MinLength = minLength;
            this.Format = format;
            this.RuleUri.AddQueryParameter("MinLength", MinLength.ToString());
            // Recording limit and format in the rule URI keeps differently configured instances on
            // one property distinct.
            this.RuleUri.AddQueryParameter("Format", Format);
            this.InputProperties = new List<IPropertyInfo> { primaryProperty };
        }

        public int MinLength { get; private set; }
        public string Format { get; private set; }

        protected override void Execute(IRuleContext context)
        {
            Object value = context.InputPropertyValues[this.PrimaryProperty];

            // Null passes, so this rule alone does not demand a value. An empty string is not null
            // and fails whenever MinLength is above 0. Example with MinLength 3: "ab" fails and
            // "abc" passes.
            if (value != null && value.ToString().Length < MinLength)
            {
                if (!IsAsync)
                {
                    var pagecontent =
                        Globalization.PageContentNameValueList.GetStrings(new[] {this.PageContentId });
                    // With Format "N0" and MinLength 1000 the message gets "1,000" under an en-US
                    // culture; an empty Format gives the plain "1000".
                    var messageMinLength = string.IsNullOrEmpty(Format) ? MinLength.ToString() : MinLength.ToString(Format);
                    string errorMessage = pagecontent.GetPageContentValue(this.PageContentId, FieldCaption, messageMinLength);

                    context.AddErrorResult(this.PrimaryProperty, errorMessage);
                }
                else
                {
                    // The callback adds either the lookup error, with no property, or the
                    // localized message, then calls Complete.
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
                                var messageMinLength = string.IsNullOrEmpty(Format) ? MinLength.ToString() : MinLength.ToString(Format);
                                string errorMessage = pagecontent.GetPageContentValue(PageContentId, FieldCaption, messageMinLength);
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
