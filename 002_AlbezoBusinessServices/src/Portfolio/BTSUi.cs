namespace Albezo.BusinessServices.Portfolio
{
    /// <summary>
    /// Page content keys, by name, of the portfolio metric rules loader.
    /// </summary>
    public static class BTSUi
    {
        public const string PageIdCommon = "PageIdCommon";
        public const string PageIdGlobal = "PageIdGlobal";
    }
}
