namespace Albezo.WebApi.Models.BackgroundJobs
{
    /// <summary>
    /// One state change in a job's history.
    /// </summary>
    public class JobStateHistoryModel
    {
        /// <summary>
        /// Gets or sets the time the record was created in the data store.
        /// </summary>
        public DateTime CreatedAt { get; set; }

        /// <summary>
        /// Gets or sets the data for the event.
        /// </summary>
        public IDictionary<string, string> Data { get; set; }

        /// <summary>
        /// Gets or sets the reason for the event.
        /// </summary>
        public string Reason { get; set; }

        /// <summary>
        /// Gets or sets the state of the OcpJob.
        /// </summary>
        public JobState State { get; set; }
    }
}
