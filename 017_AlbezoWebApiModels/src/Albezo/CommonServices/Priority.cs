namespace Albezo.CommonServices
{
    /// <summary>
    /// Priority of a pull notification. Normal is 0, the default; the unsubmitted-time reminder
    /// query returns 3 (High) for overdue time and 2 (Medium) otherwise.
    /// </summary>
    public enum Priority
    {
        Normal,
        Low,
        Medium,
        High
    }
}
