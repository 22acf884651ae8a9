namespace Albezo.BusinessServices.Task
{
    /// <summary>
    /// Billing type of a task's engagement.
    /// </summary>
    public enum BillingType
    {
        Default,
        Hourly,
        Daily,
        Fixed,
        MilestoneHourly,
        MilestoneDaily
    }
}
