/*
 * Combinable day flags, each a distinct power of two; for example Monday | Friday gives 1 + 16 =
 * 17.
 */
using System;

namespace Albezo.CommonServices.Notifications
{
    [Flags]
    public enum DaysOfWeek
    {
        Monday = 1,

        Tuesday = 2,

        Wednesday = 4,

        Thursday = 8,

        Friday = 16,

        Saturday = 32,

        Sunday = 64,

        WorkingDays = 128,

        WorkWeekStart = 256,

        WorkWeekEnd = 512
    }
}
