/*
 * Refreshes open request reminders. PopulateNotificationsAsync takes the OpenRequestsRepository
 * from the shared repository lookup, awaits its notification rows, and writes a copy of each row
 * to the notification repository under the Requests type. Unlike the Data = true mapping used by
 * the sibling entities, each row's own Data value is carried through. Nothing is written when the
 * lookup yields null.
 */
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Albezo.BusinessServices.Repositories.ResourceReminder;
using Albezo.CommonServices.Notifications;

namespace Albezo.BusinessServices.WebEntities.ResourceReminder
{
    /// <summary>
    /// Open Requests event notifications population implementation.
    /// </summary>
    /// <seealso cref="IResourceReminderEntity" />
    public class OpenRequestsEntity : ResourceReminderEntityBase, IResourceReminderEntity
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="OpenRequestsEntity" /> class.
        /// </summary>
        /// <param name="resourceReminderNotificationRepository">The resource reminder notification repository.</param>
        /// <param name="resourceReminderRepositories">The resource reminder repositories.</param>
        public OpenRequestsEntity(
            IResourceReminderNotificationRepository resourceReminderNotificationRepository,
            IEnumerable<IResourceReminderRepository> resourceReminderRepositories)
            : base(resourceReminderNotificationRepository, resourceReminderRepositories)
        {
        }

        /// <summary>
        /// Populates the open requests notifications.
        /// </summary>
        public async System.Threading.Tasks.Task PopulateNotificationsAsync()
        {
            // The lookup is indexed by the concrete repository type, so it selects this entity's
            // source among the repositories given to the constructor.
            IResourceReminderRepository openRequestsRepository = ResourceReminderRepositories[typeof(OpenRequestsRepository)];
            // A null lookup result ends the method before any fetch or write happens.
            if (openRequestsRepository == null)
            {
                return;
            }

            // ConfigureAwait(false) lets the method resume without the captured synchronization
            // context.
            IEnumerable<ResourceReminderNotificationDTO> dataSource = await openRequestsRepository.PopulateNotificationsAsync().ConfigureAwait(false);

            // Copies ResourceId, Data, TotalRecords and DiscoveredOn into new DTOs; ToList runs
            // the projection before AddOrUpdate gets the list, and an empty source gives it an
            // empty list.
            ResourceReminderNotificationRepository.AddOrUpdate(
                dataSource.Select(
                    r => new ResourceReminderNotificationDTO
                    {
                        ResourceId = r.ResourceId,
                        Data = r.Data,
                        TotalRecords = r.TotalRecords,
                        DiscoveredOn = r.DiscoveredOn,
                    }).ToList(),
                ResourceReminderNotificationTypes.Requests);
        }
    }
}
