/*
 * Recurring-job snapshot mapped from Hangfire's RecurringJobDto; Cron and TimeZoneId are kept as
 * stored strings, and LastJobState is Hangfire's state name, not JobState.
 */
using System;

namespace Albezo.CommonServices.BackgroundJobs
{
    public class ScheduledJob
    {
        public DateTime? CreatedAt { get; set; }

        public string Cron { get; set; }

        public string Id { get; set; }

        public DateTime? LastExecution { get; set; }

        public string LastJobId { get; set; }

        public string LastJobState { get; set; }

        public DateTime? NextExecution { get; set; }

        public string TimeZoneId { get; set; }
    }
}
