namespace Albezo.BusinessServices.Timesheet
{
    /// <summary>
    /// Entity codes of PlanningInDays.UserUnitType; time is "TIM".
    /// </summary>
    public static class ServiceArea
    {
        public const string Timesheet = "TIM";
    }
}
