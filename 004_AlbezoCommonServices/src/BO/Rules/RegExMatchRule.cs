/*
 * Checks a property's string form against a regular expression and reports a localized error when
 * it does not match. The expression is either given as raw text or picked from a small built-in
 * set. Every constructor ends in one of two full constructors, which store the pattern, add it to
 * the rule URI and register the primary property as the only input. Execute applies NullOption to
 * null values and runs the match. On failure it fetches the message text by PageContentId, either
 * directly or through an async lookup whose callback adds the error and completes the context.
 */
using Csla.Core;
using Csla.Rules;
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;

namespace Albezo.CommonServices.BO.Rules
{
    public class RegExMatchRule : CPBusinessRule
    {
        /// <summary>
        /// Page-content key used by the overloads that take no pageContentId.
        /// </summary>
        private const string DefaultPagecontentid = "60060";

        public RegExMatchRule(IPropertyInfo primaryProperty, string fieldCaption, string expression) : this(primaryProperty, fieldCaption, DefaultPagecontentid , expression, API_ERROR_CODE)
        {

        }

        public string Expression { get; private set; }
        /// <summary>
        /// No constructor sets this, so it starts at ReturnFalse (0) and a null value fails unless
        /// the caller changes it.
        /// </summary>
        public NullResultOptions NullOption { get; set; }

        public RegExMatchRule(IPropertyInfo primaryProperty, string fieldCaption, string expression, int apiErrorCode) 
            : this(primaryProperty, fieldCaption, DefaultPagecontentid, expression, apiErrorCode)
        {

        }
        public RegExMatchRule(IPropertyInfo primaryProperty, string fieldCaption, string pageContentId, string expression, int apiErrorCode = API_ERROR_CODE) 
            : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
        {
            this.Expression = expression;
            // Putting the pattern in the rule URI keeps rules on the same property with different
            // expressions distinct.
            this.RuleUri.AddQueryParameter("e", Expression);
            // Declaring the primary property as input is what puts its value into
            // context.InputPropertyValues during Execute.
            this.InputProperties = new List<IPropertyInfo> { primaryProperty };
        }

        public RegExMatchRule(IPropertyInfo primaryProperty, string fieldCaption, RegExPatterns pattern) : this(primaryProperty, fieldCaption, DefaultPagecontentid, pattern, API_ERROR_CODE)
        {

        }

        public RegExMatchRule(IPropertyInfo primaryProperty, string fieldCaption, RegExPatterns pattern, int apiErrorCode) : this(primaryProperty, fieldCaption, DefaultPagecontentid, pattern, apiErrorCode)
        {

        }

        public RegExMatchRule(IPropertyInfo primaryProperty, string fieldCaption, string pageContentId, RegExPatterns pattern, int apiErrorCode = API_ERROR_CODE) 
            : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
        {
            this.Expression = GetPattern(pattern);
            this.RuleUri.AddQueryParameter("e", Expression);
            this.InputProperties = new List<IPropertyInfo> { primaryProperty };
        }

        protected override void Execute(IRuleContext context)
        {
            Object value = context.InputPropertyValues[this.PrimaryProperty];

            bool result;

            Regex regex = new Regex(this.Expression);

            // ConvertToEmptyString turns null into "" and lets the regex decide; with the SSN
            // pattern "" fails, while a pattern that can match empty text would pass.
            if (value == null && this.NullOption == NullResultOptions.ConvertToEmptyString)
            {
                value = string.Empty;
            }

            if (value == null)
            {
                // Reached only for ReturnFalse or ReturnTrue, where the option alone decides the
                // result.
                result = (this.NullOption == NullResultOptions.ReturnTrue);
            }
            else
            {
                // IsMatch finds a match anywhere unless the pattern is anchored; both built-in
                // patterns use ^ and $, so the whole value must match.
                result = regex.IsMatch(value.ToString());
            }
            if (!result)
            {
                if (!IsAsync)
                {
                    var pagecontent = Globalization.PageContentNameValueList.GetStrings(new[] {this.PageContentId });

                    string errorMessage = pagecontent.GetPageContentValue(this.PageContentId, FieldCaption);
                    context.AddErrorResult(this.PrimaryProperty, errorMessage);
                }
                else
                {
                    // The callback adds either the lookup error or the localized message, then
                    // calls Complete, so the async rule finishes only once the text is available.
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
                                string errorMessage = pagecontent.GetPageContentValue(PageContentId, FieldCaption);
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

        private string GetPattern(RegExPatterns pattern)
        {
            string result;

            switch(pattern)
            {
                case RegExPatterns.SSN:
                    // Example: "123-45-6789" matches, "123456789" does not.
                    result = @"^\d{3}-\d{2}-\d{4}$";
                    break;
                case RegExPatterns.Email:
                    result = @"^[A-Za-z0-9._%-]+@[A-Za-z0-9.-]+\.[A-Za-z]{2,4}$";
                    break;
                default:
                    // For a value outside the enum the pattern is empty, and an empty Regex
                    // matches any string.
                    result = string.Empty;
                    break;
            }

            return result;
        }

        /// <summary>
        /// Decides how Execute treats a null property value.
        /// </summary>
        public enum NullResultOptions
        {
            ReturnFalse = 0,
            ReturnTrue = 1,
            ConvertToEmptyString = 2
        }

        public enum RegExPatterns
        {
            SSN,
            Email
        }

    }
}
