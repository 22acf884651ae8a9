namespace Albezo.BusinessServices.PullNotifications
{
    /// <summary>
    /// Routes of the client a pull notification opens.
    /// </summary>
    public static class Route
    {
        public const string Timesheet = "Timesheet";
    }
}
