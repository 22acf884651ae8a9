namespace Albezo.BusinessServices.Project
{
    /// <summary>
    /// Page content ids of the split billing rules: the main contact caption, the percentage caption and its range message (the ids the split billing rules read).
    /// </summary>
    public static class CommonPageCodes_Enums
    {
        public const string Customer_MainContactId = "62305";
        public const string Generic_Percentage = "96054";
        public const string Generic_PercentageRange = "90814";
    }
}
