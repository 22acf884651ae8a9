namespace Albezo.BusinessServices.PlanningUnits
{
    /// <summary>
    /// The unit effort is planned in for a planning area. Hours is the default where no unit is
    /// configured (ProfileConfigurationHelper).
    /// </summary>
    public enum PlanningUnits
    {
        Hours,
        Days,
        Ftes
    }
}
