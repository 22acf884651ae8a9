/*
 * One asynchronous, parameterless call that yields ResourceReminderNotificationDTO items, the same
 * type the notification repository's AddOrUpdate accepts.
 */
using System.Collections.Generic;
using System.Threading.Tasks;

using Albezo.BusinessServices.WebEntities.ResourceReminder;

namespace Albezo.BusinessServices.Repositories.ResourceReminder
{
    public interface IResourceReminderRepository
    {
        Task<IEnumerable<ResourceReminderNotificationDTO>> PopulateNotificationsAsync();
    }
}
