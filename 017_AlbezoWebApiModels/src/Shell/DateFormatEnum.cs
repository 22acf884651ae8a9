namespace Albezo.WebApi.Models.Shell
{
    /// <summary>
    /// ShortDate is 0, the default for unset values.
    /// </summary>
    public enum DateFormatEnum
    {
        ShortDate,
        ShortDateTime,
        ShortDateWeekday,
        Time
    }
}
