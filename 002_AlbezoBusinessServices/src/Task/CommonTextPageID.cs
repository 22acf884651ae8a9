namespace Albezo.BusinessServices.Task
{
    /// <summary>
    /// Page content ids of the task assignment rule texts; the numbers are those the callers note, and those the
    /// metadata rules of the assignments use for a required field, a duplicate and a maximum or minimum.
    /// </summary>
    public static class CommonTextPageID
    {
        public const string CommonTextTaskAssignmentPercentCompletn = "98260";
        public const string CommonTextTaskAssignmentRemainingHrs = "98257";
        public const string CommonTextTaskAssignmentEntryWeek = "143938";
        public const string CommonTextValidateForecastBetween = "95907";
        public const string CommonTextTaskAssignmentActualstartlater = "91280";
        public const string CommonTextSomeFieldsMayNotBeBlank = "60055";
        public const string CommonTextTaskAssignmentDuplWarning = "93356";
        public const string CommonTextTaskAssignmentRemainWrnMax = "60058";
        public const string CommonTextTaskAssignmentRemainWrnMin = "60059";
    }
}
