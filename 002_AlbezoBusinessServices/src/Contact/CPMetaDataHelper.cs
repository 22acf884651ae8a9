namespace Albezo.BusinessServices.Contact
{
    /// <summary>
    /// Page content keys, by name, of the contact rules loader.
    /// </summary>
    public static class CPMetaDataHelper
    {
        public const string SCR_ID = "SCR_ID";
        public const string SCR_EXTFLDS = "SCR_EXTFLDS";
    }
}
