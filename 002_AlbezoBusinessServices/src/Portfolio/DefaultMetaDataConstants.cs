namespace Albezo.BusinessServices.Portfolio
{
    /// <summary>
    /// Page content keys, by name, of the portfolio access rules loader.
    /// </summary>
    public static class DefaultMetaDataConstants
    {
        public const string DEFAULT_ENTITY_API_ID = "DEFAULT_ENTITY_API_ID";
    }
}
