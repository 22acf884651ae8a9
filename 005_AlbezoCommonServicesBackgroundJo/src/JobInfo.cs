/*
 * Holds the details of one background job as JobMonitor.GetJobInfo builds them: timestamps, string
 * properties, rendered method source and state history.
 */
using System;
using System.Collections.Generic;

namespace Albezo.CommonServices.BackgroundJobs
{
    public class JobInfo
    {
        public DateTime? CreatedAt { get; set; }

        public DateTime? ExpireAt { get; set; }

        public IList<JobStateHistory> History { get; set; }

        public string Id { get; set; }

        public IDictionary<string, string> Properties { get; set; }

        public string ScheduledJobId
        {
            get
            {
                string scheduledJobId;
                // Null comes back both when Properties is unset and when the key is absent;
                // JobMonitor always fills Properties, so for its results only a missing key gives
                // null.
                if (Properties is null || !Properties.TryGetValue("ScheduledJobId", out scheduledJobId))
                {
                    return null;
                }

                return scheduledJobId;
            }
        }

        public string Source { get; set; }
    }
}
