namespace Albezo.BusinessServices.WebEntities.ResourceReminder
{
    using System;

    using Albezo.CommonServices;
    using Albezo.CommonServices.Notifications;

    /// <summary>
    /// Reminder notification as stored per type, adding the notification type to the priority,
    /// time, count and data fields.
    /// </summary>
    public class ResourceReminderNotification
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
        /// Gets or sets the notification type.
        /// </summary>
        public ResourceReminderNotificationTypes NotificationType { get; set; }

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
