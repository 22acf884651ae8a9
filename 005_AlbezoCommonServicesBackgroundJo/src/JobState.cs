/*
 * Flag set of job states; JobMonitor tests each bit separately, and All sets every bit.
 */
using System;

namespace Albezo.CommonServices.BackgroundJobs
{
    [Flags]
    public enum JobState : uint
    {
        Undefined = 0x00,

        Failed = 0x01,

        Processing = 0x02,

        Succeeded = 0x04,

        Enqueued = 0x08,

        All = 0xFFFFFFFF
    }
}
