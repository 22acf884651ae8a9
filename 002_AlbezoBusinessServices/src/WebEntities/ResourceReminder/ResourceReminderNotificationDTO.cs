using System;
using Albezo.CommonServices;

namespace Albezo.BusinessServices.WebEntities.ResourceReminder
{
    /// <summary>
    /// The ResourceReminderNotifications data.
    /// </summary>
    public class ResourceReminderNotificationDTO
    {
        /// <summary>
        /// Gets or sets Priority.
        /// </summary>
        public Priority Priority { get; set; }

        /// <summary>
        /// Gets or sets Data.
        /// </summary>
        public object Data { get; set; }

        /// <summary>
        /// Gets or sets the date the record was discovered.
        /// </summary>
        public DateTime DiscoveredOn { get; set; }

        /// <summary>
        /// Gets or sets the related GuidId.
        /// </summary>
        public Guid ResourceId { get; set; }

        /// <summary>
        /// Gets or sets the TotalRecords count.
        /// </summary>
        public int TotalRecords { get; set; }
    }
}
