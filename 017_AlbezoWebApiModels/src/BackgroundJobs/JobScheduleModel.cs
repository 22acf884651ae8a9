namespace Albezo.WebApi.Models.BackgroundJobs
{
    /// <summary>
    /// A recurring job schedule.
    /// </summary>
    public class JobScheduleModel
    {
        /// <summary>
        /// Gets or sets the time the schedule was created in the data store.
        /// </summary>
        public DateTime? CreatedAt { get; set; }

        /// <summary>
        /// Gets or sets the Cron 6 expression used to determine when the job will run.
        /// </summary>
        public string Cron { get; set; }

        /// <summary>
        /// Gets or sets the long identifier.
        /// </summary>
        public string Id { get; set; }

        /// <summary>
        /// Gets or sets the time the job was last initiated.
        /// </summary>
        public DateTime? LastExecution { get; set; }

        /// <summary>
        /// Gets or sets the OcpJob identifier of the last job.
        /// </summary>
        public string LastJobId { get; set; }

        /// <summary>
        /// Gets or sets the state of the last job.
        /// </summary>
        public string LastJobState { get; set; }

        /// <summary>
        /// Gets or sets the time the job should be initiated.
        /// </summary>
        public DateTime? NextExecution { get; set; }

        /// <summary>
        /// Gets or sets the identifier of the TimeZoneInfo the job will be executed in.
        /// </summary>
        public string TimeZoneId { get; set; }
    }
}
