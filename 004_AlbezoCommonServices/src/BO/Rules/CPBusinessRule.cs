/*
 * A base for the validation rules that carries three values: the page content id that names a
 * rule's message text, the field caption placed into that text, and an error code for API callers.
 * Each constructor records these values as properties and also as query parameters on the rule
 * URI. Static helpers fetch a message by its page content id and join the messages of a
 * broken-rules collection into one line-separated string.
 */
using System;
using System.Linq;
using System.Text;
using Albezo.CommonServices.BO.Globalization;
using Csla;
using Csla.Core;
using Csla.Rules;

namespace Albezo.CommonServices.BO.Rules
{
    public abstract class CPBusinessRule : BusinessRule
    {
        /// <summary>
        /// The error code used when a constructor is given none.
        /// </summary>
        protected const int API_ERROR_CODE = -9;

        public string PageContentId { get; private set; }
        public int ApiErrorCode { get; private set; }
        public string FieldCaption { get; private set; }

        public CPBusinessRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode) :
            base(primaryProperty)
        {
            // Adding each argument to RuleUri makes the URI carry the rule's settings, so
            // instances on one property with different captions, ids or codes get different rule
            // URIs.
            this.RuleUri.AddQueryParameter("FieldCaption", fieldCaption);
            FieldCaption = fieldCaption;

            this.RuleUri.AddQueryParameter("PageContentId", pageContentId);
            PageContentId = pageContentId;

            this.RuleUri.AddQueryParameter("ApiErrorCode", apiErrorCode.ToString());
            ApiErrorCode = apiErrorCode;
        }

        /// <summary>
        /// Uses the default error code.
        /// </summary>
        public CPBusinessRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption) :
            this(primaryProperty, pageContentId, fieldCaption, API_ERROR_CODE)
        {
        }

        public CPBusinessRule(IPropertyInfo primaryProperty) :
            this(primaryProperty, string.Empty, string.Empty, API_ERROR_CODE)
        {
        }

        /// <summary>
        /// The text of one page content id, as the rules read their messages.
        /// </summary>
        public static string GetMessage(string pageContentId)
        {
            // Fetches the strings for this one id, then reads that id's value back out of the
            // returned list.
            return PageContentNameValueList.GetStrings(pageContentId).GetPageContentValue(pageContentId);
        }

        public static string GetBrokenRulesMessage(BrokenRulesCollection rules, bool convToJs = false)
        {
            // A null or empty collection gives an empty string, not null.
            if (rules == null || rules.Count == 0)
                return string.Empty;

            // 50 characters per rule is only the starting capacity; the builder grows as needed.
            StringBuilder brokenRuleMessage = new StringBuilder(50 * rules.Count);

            foreach (var br in rules)
            {
                // Falls back to RuleName when a broken rule has no description, so every broken
                // rule yields a line.
                if (string.IsNullOrEmpty(br.Description))
                {
                    // For JavaScript the separator is a backslash and an n as two characters, for
                    // use inside a script string, and the text also goes through Utility.ConvToJs.
                    // For example, descriptions A and B give "A\nB\n".
                    if (convToJs)
                        brokenRuleMessage.AppendFormat("{0}\\n", Utility.ConvToJs(br.RuleName, true, false));
                    else
                        brokenRuleMessage.AppendFormat("{0}\n", br.RuleName);
                }
                else
                {
                    if (convToJs)
                        brokenRuleMessage.AppendFormat("{0}\\n", Utility.ConvToJs(br.Description, true, false));
                    else
                        brokenRuleMessage.AppendFormat("{0}\n", br.Description);
                }
            }

            // A separator also follows the last line.
            return brokenRuleMessage.ToString();
        }
    }
}
