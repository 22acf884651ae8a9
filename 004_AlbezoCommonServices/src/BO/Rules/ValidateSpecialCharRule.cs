using Csla.Core;
using Csla.Rules;
using System;
using System.Collections.Generic;

namespace Albezo.CommonServices.BO.Rules
{
    /// <summary>
    /// Fails when a non-blank value contains "|"; null, empty and whitespace-only values pass.
    /// </summary>
    public class ValidateSpecialCharRule : CPBusinessRule
    {
        private const string DefaultPagecontentid = "96211";

        public ValidateSpecialCharRule(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
            : this(primaryProperty, fieldCaption, DefaultPagecontentid, apiErrorCode)
        {

        }

        /// <summary>
        /// The optional arguments make this the constructor for the (property, caption) and
        /// (property, caption, id) forms.
        /// </summary>
        public ValidateSpecialCharRule(IPropertyInfo primaryProperty, string fieldCaption, string pageContentId = DefaultPagecontentid, int apiErrorCode = API_ERROR_CODE)
            : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
        {
            this.InputProperties = new List<IPropertyInfo> { primaryProperty };
        }

        protected override void Execute(IRuleContext context)
        {
            Object value = context.InputPropertyValues[this.PrimaryProperty];

            // Convert.ToString turns null into "", which IsValidString accepts.
            if (!IsValidString(Convert.ToString(value), "|"))
            {
                if (!IsAsync)
                {
                    var pagecontent = Globalization.PageContentNameValueList.GetStrings(new[] { this.PageContentId });

                    string errorMessage = pagecontent.GetPageContentValue(this.PageContentId, FieldCaption);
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
                                string errorMessage = pagecontent.GetPageContentValue(PageContentId, FieldCaption);
                                context.AddErrorResult(this.PrimaryProperty, errorMessage);
                            }
                            // Complete must run on both branches or the async rule never finishes.
                            context.Complete();
                        }, new[] { PageContentId });
                }
            }
            else
            {
                context.Complete();
            }
        }

        /// <summary>
        /// Takes a string and checks to see if it is string and the string 
        /// does not contain a string that is passed in. Returns true if string
        /// is null, empty or whitespace.
        /// </summary>
        /// <param name="str">String to be checked</param>
        /// <param name="ch">String to check against</param>
        /// <returns>True or False, depending on if the string contains the ch param</returns>
        private static bool IsValidString(string str, string ch)
        {
            // Blank input is accepted before the separator search, so a value of only spaces is
            // never checked for "|".
            if (str == null || string.IsNullOrEmpty(str.Trim()))
            {
                return true;
            }

            return !(str.Contains(ch));
        }
    }
}
