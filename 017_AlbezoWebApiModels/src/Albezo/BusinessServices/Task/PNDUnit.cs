namespace Albezo.BusinessServices.Task
{
    /// <summary>
    /// Planning unit of a project plan. The settings query maps the stored letter 'D' to 1, 'F' to
    /// 2 and anything else ('H') to 0 before casting to this type. The callers name each unit in
    /// several ways (the task tree validator compares planned days for Weekly, FTEs for Daily and
    /// hours for Hourly), so those names share the unit's number.
    /// </summary>
    public enum PNDUnit
    {
        Hours = 0,
        Hourly = Hours,

        Days = 1,
        Day = Days,
        Weekly = Days,

        FTEs = 2,
        FTE = FTEs,
        Fte = FTEs,
        Ftes = FTEs,
        FullTimeEquivalents = FTEs,
        Daily = FTEs,

        PlatformDefault = 3,
        Percentage = 4
    }
}
