namespace Albezo.BusinessServices.Contact
{
    /// <summary>
    /// Metadata entities of the contact settings.
    /// </summary>
    public static class CPResourceLists
    {
        public const string GetSystemCode = "GuestAccessSettings";
    }
}
