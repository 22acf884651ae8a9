namespace Albezo.BusinessServices.Timesheet
{
    /// <summary>
    /// Results of TimesheetCommand.AccessCheckTime for standard time: -546 no standard time feature, -18 another
    /// resource's entry, -10 no entry.
    /// </summary>
    public static class CPErrors
    {
        public const int STD_T_REJECTED = -546;
        public const int ACCESS_CHECK_ON_TIME_FAILED = -18;
        public const int TIME_LOCKED = -10;
    }
}
