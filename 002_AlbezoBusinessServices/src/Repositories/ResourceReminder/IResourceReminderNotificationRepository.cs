/*
 * Keeps reminder notifications per resource and reminder type, with synchronous add-or-update,
 * delete and read calls.
 */
using System;
using System.Collections.Generic;

using Albezo.BusinessServices.WebEntities.ResourceReminder;
using Albezo.CommonServices.Notifications;

namespace Albezo.BusinessServices.Repositories.ResourceReminder
{
    public interface IResourceReminderNotificationRepository
    {
        void AddOrUpdate(IEnumerable<ResourceReminderNotificationDTO> resourceReminderNotifications, ResourceReminderNotificationTypes reminderType);

        /// <summary>
        /// Narrower than the overload below: it names the reminder type as well as the resource id.
        /// </summary>
        void Delete(Guid resourceId, ResourceReminderNotificationTypes reminderType);

        void Delete(Guid resourceId);

        ResourceReminderNotifications Get(Guid resourceId);
    }
}
