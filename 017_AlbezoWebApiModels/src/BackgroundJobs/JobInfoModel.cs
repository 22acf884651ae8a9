namespace Albezo.WebApi.Models.BackgroundJobs
{
    /// <summary>
    /// A background job record with its state history and properties.
    /// </summary>
    public class JobInfoModel
    {
        /// <summary>
        /// Gets or sets the time the job was created in the data store.
        /// </summary>
        public DateTime? CreatedAt { get; set; }

        /// <summary>
        /// Gets or sets the time the job will expire.
        /// </summary>
        public DateTime? ExpireAt { get; set; }

        /// <summary>
        /// Gets or sets the state history of the job.
        /// </summary>
        public IList<JobStateHistoryModel> History { get; set; }

        /// <summary>
        /// Gets or sets the long identifier.
        /// </summary>
        public string Id { get; set; }

        /// <summary>
        /// Gets or sets the job properties.
        /// </summary>
        public IDictionary<string, string> Properties { get; set; }

        /// <summary>
        /// Gets or sets the source used to enqueue the job.
        /// </summary>
        public string Source { get; set; }
    }
}
