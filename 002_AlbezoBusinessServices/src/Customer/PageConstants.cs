namespace Albezo.BusinessServices.Customer
{
    /// <summary>
    /// Page content keys, by name, of the customer vendor rules loader.
    /// </summary>
    public static class PageConstants
    {
        public static class Other
        {
            public const string PurchasingModels = "PurchasingModels";
            public const string JobBoardSetup = "JobBoardSetup";
        }
    }
}
