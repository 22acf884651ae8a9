namespace Albezo.BusinessServices.ResourceScheduling
{
    /// <summary>
    /// Period of the worksheet availability filter; the settings default to Week.
    /// </summary>
    public enum AvailabilityFilterTimePeriodOption
    {
        Week
    }
}
