/*
 * Fails a property whose value is null or whose string form is empty or only whitespace, and
 * reports a localized message looked up by page-content key. The three shorter constructors supply
 * the default key or API error code and forward to the full one. That constructor registers the
 * primary property as the rule's only input. Execute fetches the message synchronously or through
 * an async lookup whose callback adds the error and completes the context.
 */
using Csla.Core;
using Csla.Rules;
using System;
using System.Collections.Generic;

namespace Albezo.CommonServices.BO.Rules
{
    public class StringRequiredRule : CPBusinessRule
    {
        private const string DEFAULT_PAGECONTENTID = "60055";

        public StringRequiredRule(IPropertyInfo primaryProperty, string fieldCaption) : this(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, API_ERROR_CODE)
        {

        }

        /// <summary>
        /// This overload takes fieldCaption before pageContentId, while the full constructor takes
        /// pageContentId first; the forwarding call swaps them into the base order.
        /// </summary>
        public StringRequiredRule(IPropertyInfo primaryProperty, string fieldCaption, string pageContentId) : this(primaryProperty, pageContentId, fieldCaption, API_ERROR_CODE)
        {

        }

        public StringRequiredRule(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode) : this(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, apiErrorCode)
        {
            
        }

        public StringRequiredRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode) : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
        {
            this.InputProperties = new List<IPropertyInfo> { primaryProperty };
        }

        protected override void Execute(IRuleContext context)
        {
            Object value = context.InputPropertyValues[this.PrimaryProperty];

            // Whitespace counts as missing: "   " fails, " a " passes.
            if (value == null || string.IsNullOrWhiteSpace(value.ToString()))
            {
                if (!IsAsync)
                {
                    var pagecontent = Globalization.PageContentNameValueList.GetStrings(new[] {this.PageContentId});

                    string errorMessage = pagecontent.GetPageContentValue(this.PageContentId, FieldCaption);
                    context.AddErrorResult(this.PrimaryProperty, errorMessage);
                }
                else
                {
                    // On lookup failure the error text is added with no property; Complete runs in
                    // either case.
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
    }
}
