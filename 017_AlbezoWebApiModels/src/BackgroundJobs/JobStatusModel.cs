namespace Albezo.WebApi.Models.BackgroundJobs
{
    /// <summary>
    /// Current status of one job run.
    /// </summary>
    public class JobStatusModel
    {
        /// <summary>
        /// Gets or sets the exception details.
        /// </summary>
        public string ExceptionDetails { get; set; }

        /// <summary>
        /// Gets or sets the exception message.
        /// </summary>
        public string ExceptionMessage { get; set; }

        /// <summary>
        /// Gets or sets the full name of the exception type.
        /// </summary>
        public string ExceptionType { get; set; }

        /// <summary>
        /// Gets or sets the long identifier of the OcpJob.
        /// </summary>
        public string Id { get; set; }

        /// <summary>
        /// Gets or sets the time the OcpJob was initiated.
        /// </summary>
        public DateTime? InitiatedAt { get; set; }

        /// <summary>
        /// Gets or sets the reason for the OcpJob being in the current state.
        /// </summary>
        public string Reason { get; set; }

        /// <summary>
        /// Gets or sets the identifier of the job server instance in the data store.
        /// </summary>
        public string ServerId { get; set; }

        /// <summary>
        /// Gets or sets the current state of the OcpJob.
        /// </summary>
        public JobState State { get; set; }

        /// <summary>
        /// Gets or sets the total execution duration of the OcpJob.
        /// </summary>
        public long? TotalDuration { get; set; }
    }
}
