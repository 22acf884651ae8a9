namespace Albezo.BusinessServices.Timesheet
{
    /// <summary>
    /// Page content key of the time audit rules.
    /// </summary>
    public static class PageContentIDs
    {
        public const string TimeAudit = "TimeAudit";
    }
}
