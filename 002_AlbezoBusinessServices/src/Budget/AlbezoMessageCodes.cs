namespace Albezo.BusinessServices.Budget
{
    /// <summary>
    /// Page content keys, by name, of the rules loaders.
    /// </summary>
    public static class AlbezoMessageCodes
    {
        public static class BO
        {
            public const string GLOBAL_METADATA_RELOAD = "GLOBAL_METADATA_RELOAD";
            public const string BSLEVEL_ADD_BUSINESSRULES_RELOAD = "BSLEVEL_ADD_BUSINESSRULES_RELOAD";
        }
    }
}
