namespace Albezo.BusinessServices.ResourceScheduling
{
    /// <summary>
    /// Worksheet setting read from the ResourceSchedulingWorksheetSettings cookie. No caller names a
    /// value.
    /// </summary>
    public enum GanttChartScale
    {
    }
}
