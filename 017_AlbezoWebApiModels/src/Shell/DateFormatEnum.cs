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
        Time,
        // Formats named by the profile configurations, after the first four.
        DateTime,
        DateTimeShort,
        DateTimeWithOffset,
        LongDate,
        Short,
        ShortAndTime,
        Short_Date,
        Short_Time,
        // Named by the resource request profile, after Short_Time.
        DateTimeLong
    }
}
