using System.Collections.Generic;

namespace Albezo.BusinessServices.WebEntities.ResourceReminder
{
    /// <summary>
    /// The ResourceReminderNotifications data.
    /// </summary>
    public class ResourceReminderNotifications
    {
        /// <summary>
        /// Gets or sets the Notifications.
        /// </summary>
        public IEnumerable<ResourceReminderNotification> Notifications { get; set; } = new List<ResourceReminderNotification>();
    }
}
