/*
 * Job states as bit flags. Undefined is 0, and All sets all 32 bits.
 */
using System;

namespace Albezo.WebApi.Models.BackgroundJobs
{
    [Flags]
    public enum JobState : uint
    {
        Undefined  = 0,
        Failed     = 1 << 0,
        Processing = 1 << 1,
        Succeeded  = 1 << 2,
        Enqueued   = 1 << 3,
        All        = UInt32.MaxValue
    }
}
