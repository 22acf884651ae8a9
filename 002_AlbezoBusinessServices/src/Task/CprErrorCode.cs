namespace Albezo.BusinessServices.Task
{
    /// <summary>
    /// Codes appended to rule messages whose text the rule gives itself.
    /// </summary>
    public static class CprErrorCode
    {
        public const int CUSTOM_MESSAGE = 702;
    }
}
