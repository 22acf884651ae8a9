/*
 * One row of JobMonitor.GetJobStatus output; which properties are filled depends on State: Reason
 * and exception fields for failures, ServerId for processing, TotalDuration for succeeded jobs.
 */
using System;

namespace Albezo.CommonServices.BackgroundJobs
{
    public class JobStatus
    {
        public string ExceptionDetails { get; set; }

        public string ExceptionMessage { get; set; }

        public string ExceptionType { get; set; }

        public string Id { get; set; }

        public DateTime? InitiatedAt { get; set; }

        public string Reason { get; set; }

        public string ServerId { get; set; }

        public JobState State { get; set; }

        public long? TotalDuration { get; set; }
    }
}
