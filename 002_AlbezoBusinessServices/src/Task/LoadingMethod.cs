namespace Albezo.BusinessServices.Task
{
    /// <summary>
    /// How an assignment spreads its work (WorkSheetLoadingMethod.Code 0 to 4).
    /// </summary>
    public enum LoadingMethod
    {
        CalculateDuration = 0,
        SetLevelToWork = 1,
        SetLoadToWork = 2,
        SetDurationToTime = 3,
        Percent = 4
    }
}
