/*
 * Refreshes rejected request reminders. PopulateNotificationsAsync takes the
 * RejectedRequestsRepository from the shared repository lookup, awaits its notification rows, and
 * writes one DTO per row to the notification repository under the Rejection type, with Data always
 * set to true. When the lookup yields null, the method returns without writing anything.
 */
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Albezo.BusinessServices.Repositories.ResourceReminder;
using Albezo.CommonServices.Notifications;

namespace Albezo.BusinessServices.WebEntities.ResourceReminder
{
    /// <summary>
    /// The rejected request insight entity implementation.
    /// </summary>
    /// <seealso cref="IResourceReminderEntity" />
    public class RejectedRequestsEntity : ResourceReminderEntityBase, IResourceReminderEntity
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="RejectedRequestsEntity" /> class.
        /// </summary>
        /// <param name="resourceReminderNotificationRepository">The resource reminder notification repository.</param>
        /// <param name="resourceReminderRepositories">The resource reminder repositories.</param>
        public RejectedRequestsEntity(
            IResourceReminderNotificationRepository resourceReminderNotificationRepository,
            IEnumerable<IResourceReminderRepository> resourceReminderRepositories)
            : base(resourceReminderNotificationRepository, resourceReminderRepositories)
        {
        }

        /// <summary>
        /// Populates the rejected request notifications.
        /// </summary>
        public async System.Threading.Tasks.Task PopulateNotificationsAsync()
        {
            // The lookup is indexed by the concrete repository type; the result is null-checked
            // before it is used.
            IResourceReminderRepository rejectedReqeustsRepository = ResourceReminderRepositories[typeof(RejectedRequestsRepository)];
            if (rejectedReqeustsRepository == null)
            {
                // Returning here skips both the fetch and the write, so existing Rejection
                // notifications are left untouched.
                return;
            }

            // ConfigureAwait(false) lets the continuation run without the captured synchronization
            // context.
            IEnumerable<ResourceReminderNotificationDTO> dataSource =
                await rejectedReqeustsRepository.PopulateNotificationsAsync().ConfigureAwait(false);

            // Each row becomes a new DTO carrying ResourceId, TotalRecords and DiscoveredOn, with
            // Data forced to true; ToList evaluates the projection before AddOrUpdate, and an
            // empty result passes an empty list.
            ResourceReminderNotificationRepository.AddOrUpdate(
                dataSource.Select(
                    r => new ResourceReminderNotificationDTO
                    {
                        ResourceId = r.ResourceId,
                        Data = true,
                        TotalRecords = r.TotalRecords,
                        DiscoveredOn = r.DiscoveredOn
                    }).ToList(),
                ResourceReminderNotificationTypes.Rejection);
        }
    }
}
