using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Albezo.BusinessServices.Repositories.ResourceReminder;
using Albezo.CommonServices.Notifications;

namespace Albezo.BusinessServices.WebEntities.ResourceReminder
{
    /// <summary>
    /// The credit note approve entity implementation.
    /// </summary>
    /// <seealso cref="IResourceReminderEntity" />
    public class CreditNoteApproveEntity : ResourceReminderEntityBase, IResourceReminderEntity
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="CreditNoteApproveEntity" /> class.
        /// </summary>
        /// <param name="resourceReminderNotificationRepository">The resource reminder notification repository.</param>
        /// <param name="resourceReminderRepositories">The resource reminder repositories.</param>
        public CreditNoteApproveEntity(IResourceReminderNotificationRepository resourceReminderNotificationRepository, IEnumerable<IResourceReminderRepository> resourceReminderRepositories)
            : base(resourceReminderNotificationRepository, resourceReminderRepositories)
        {
        }

        /// <summary>
        /// Populates the credit note approve notifications.
        /// </summary>
        public async System.Threading.Tasks.Task PopulateNotificationsAsync()
        {
            // The repository is looked up by its concrete type. A null result means the credit
            // note source is not registered, and nothing is posted.
            IResourceReminderRepository creditNoteApproveRepository = ResourceReminderRepositories[typeof(CreditNoteApproveRepository)];
            if (creditNoteApproveRepository == null)
            {
                return;
            }

            // Every record is posted with Data = true, which only marks that items exist. The
            // count and discovery time are taken from the source.
            IEnumerable<ResourceReminderNotificationDTO> dataSource =
                await creditNoteApproveRepository.PopulateNotificationsAsync().ConfigureAwait(false);

            // The list is built with ToList before AddOrUpdate is called, under the
            // CreditNoteApprove type.
            ResourceReminderNotificationRepository.AddOrUpdate(
                dataSource.Select(
                    r => new ResourceReminderNotificationDTO
                    {
                        ResourceId = r.ResourceId,
                        Data = true,
                        TotalRecords = r.TotalRecords,
                        DiscoveredOn = r.DiscoveredOn
                    }).ToList(),
                ResourceReminderNotificationTypes.CreditNoteApprove);
        }
    }
}
