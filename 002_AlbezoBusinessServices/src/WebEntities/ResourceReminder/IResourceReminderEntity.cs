/*
 * Populates notifications asynchronously; Task is written in full so it does not resolve to the
 * Albezo.BusinessServices.Task namespace.
 */
using System.Threading.Tasks;

namespace Albezo.BusinessServices.WebEntities.ResourceReminder
{
    public interface IResourceReminderEntity
    {
        System.Threading.Tasks.Task PopulateNotificationsAsync();
    }
}
