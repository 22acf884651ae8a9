namespace Albezo.BusinessServices.Budget
{
    /// <summary>
    /// Page content keys, by name, of the rules loaders.
    /// </summary>
    public static class CPPageConstants
    {
        public const string SystemWideResources = "SystemWideResources";
        public const string CommonResources = "CommonResources";
    }
}
