/*
 * Rejects a competitor that has changed, is not marked for deletion, and has no category links. It
 * reports a localized message, looked up by page-content key, as an object-level error. AddRules
 * in the main entity file registers it.
 */
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;
using Csla.Rules;
using System;
using System.Linq;

namespace Albezo.BusinessServices.Competitor
{
    public partial class CompetitorEntity
    {
        private class ValidateCategoryRequired : CPBusinessRule
        {
            public ValidateCategoryRequired()
                : base(null, String.Empty, String.Empty, -9 )
            {
            }

            protected override void Execute(IRuleContext context)
            {
                CompetitorEntity target = (CompetitorEntity)context.Target;
                // Only edited competitors that are not marked for deletion are checked, so an
                // unchanged or deleted competitor gets no error from an empty category list.
                if (target.IsDirty && !target.IsDeleted)
                {
                    if (target.Categories.Count < 1)
                    {
                        var cmd = PageContentNameValueList.GetStrings(new string[] { "97793" });
                        var message = cmd.GetPageContentValue("97793");
                        context.AddErrorResult(message);
                    }
                }
            }
        }
    }
}
