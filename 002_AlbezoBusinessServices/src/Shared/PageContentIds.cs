namespace Albezo.BusinessServices
{
    /// <summary>
    /// Page content ids (and formats) the entities load their rule texts with. REQUIRED_TASK is the id the standard
    /// time rules read ("71606"); the amount format is the one the assignment rules write amounts with elsewhere. The
    /// caption and future-time ids carry their own names, no id being shown for them.
    /// </summary>
    public static class PageContentIds
    {
        public const string OpportunityTypeCaption = "OpportunityTypeCaption";
        public const string EngagementCaption = "EngagementCaption";
        public const string CustomerCaption = "CustomerCaption";
        public const string InvoiceCaption = "InvoiceCaption";
        public const string ProductCaption = "ProductCaption";
        public const string REQUIRED_TASK = "71606";
        public const string FUTURE_CLOSED_TASK = "FUTURE_CLOSED_TASK";
        public const string FUTURE_CLOSED_EXPENSE = "FUTURE_CLOSED_EXPENSE";

        public static class ValidationServices
        {
            public const string AmountFormat = "0.000";
        }
    }
}
