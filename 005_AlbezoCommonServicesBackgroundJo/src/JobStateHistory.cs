/*
 * One entry in a job's state history, built by JobMonitor; unrecognised Hangfire state names
 * appear as Undefined.
 */
using System;
using System.Collections.Generic;

namespace Albezo.CommonServices.BackgroundJobs
{
    public class JobStateHistory
    {
        public DateTime CreatedAt { get; set; }

        public IDictionary<string, string> Data { get; set; }

        public string Reason { get; set; }

        public JobState State { get; set; }
    }
}
