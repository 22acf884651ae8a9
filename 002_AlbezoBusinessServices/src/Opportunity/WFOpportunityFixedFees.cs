using Csla.Core;

namespace Albezo.Client.CP.Controls.Opportunities
{
    /// <summary>
    /// The opportunity fixed fees worksheet: the page content ids its rules read (the fixed fee amount caption, 203045).
    /// </summary>
    public static class WFOpportunityFixedFees
    {
        public static MobileList<string> PageContentFieldIdList
        {
            get { return new MobileList<string> { "203045" }; }
        }
    }
}
