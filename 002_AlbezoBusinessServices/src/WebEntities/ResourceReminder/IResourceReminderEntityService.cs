/*
 * Service-level counterpart, constrained to IResourceReminderEntity types, that exposes the same
 * asynchronous notification population.
 */
using System.Threading.Tasks;

namespace Albezo.BusinessServices.WebEntities.ResourceReminder
{
    public interface IResourceReminderEntityService<T> where T : IResourceReminderEntity
    {
        System.Threading.Tasks.Task PopulateNotificationsAsync();
    }
}
