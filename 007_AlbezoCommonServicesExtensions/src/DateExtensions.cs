/*
 * Returns the next date on the given weekday, counting the start date itself, and keeps the
 * start's time of day.
 */
namespace Albezo.CommonServices.Extensions
{
    using System;

    public static class DateExtensions
    {
        public static DateTime GetNextDayOccurence(this DateTime from, DayOfWeek dayOfWeek)
        {
            int fromDayofWeek = (int)from.DayOfWeek;
            int dayDiff = (int)dayOfWeek;

            // Friday (5) to Monday (1): 1 + 7 - 5 = 3 days ahead; the same weekday gives 0.
            if (dayDiff < fromDayofWeek)
            {
                dayDiff += 7;
            }

            return from.AddDays(dayDiff - fromDayofWeek);
        }
    }
}
