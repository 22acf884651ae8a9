namespace Albezo.BusinessServices.WebEntities.ResourceReminder
{
    using System;

    using Albezo.CommonServices;

    /// <summary>
    /// Notification payload carrying priority, discovery time, record count and untyped data.
    /// </summary>
    public class PullNotificationDTO
    {
        /// <summary>
        /// Gets or sets the notification priority.
        /// </summary>
        public Priority Priority { get; set; }

        /// <summary>
        /// Gets or sets the notification discovery time.
        /// </summary>
        public DateTime DiscoveredOn { get; set; }

        /// <summary>
        /// Gets or sets the total number of records.
        /// </summary>
        public int TotalRecords { get; set; }

        /// <summary>
        /// Gets or sets the notification data.
        /// </summary>
        public object Data { get; set; }
    }
}
