namespace Albezo.BusinessServices.Budget
{
    /// <summary>
    /// Keys of the CSLA global context.
    /// </summary>
    public static class ApplicationContextConstants
    {
        public const string LoggedInUser = "LoggedInUser";
    }
}
