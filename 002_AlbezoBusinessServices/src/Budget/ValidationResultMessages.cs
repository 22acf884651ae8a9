namespace Albezo.BusinessServices.Budget
{
    /// <summary>
    /// Page content ids of the budget validation messages; each constant holds its page content id.
    /// </summary>
    public static class ValidationResultMessages
    {
        public static class PageContentIds
        {
            public const string VPText52503 = "52503";
            public const string VPText70233 = "70233";
            public const string VPText79880 = "79880";
            public const string VPText79881 = "79881";
            public const string VPText93683 = "93683";
            public const string VPText99753 = "99753";
            public const string VPText99754 = "99754";
            public const string VPText99998 = "99998";
            public const string VPText99999 = "99999";
        }
    }
}
