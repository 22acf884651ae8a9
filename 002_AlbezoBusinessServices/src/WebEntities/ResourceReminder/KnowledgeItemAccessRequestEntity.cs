using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Albezo.BusinessServices.Repositories.ResourceReminder;
using Albezo.CommonServices.Notifications;

namespace Albezo.BusinessServices.WebEntities.ResourceReminder
{
    /// <summary>
    /// The knowledge item access request entity insight entity implementation.
    /// </summary>
    /// <seealso cref="IResourceReminderEntity" />
    public class KnowledgeItemAccessRequestEntity : ResourceReminderEntityBase, IResourceReminderEntity
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="KnowledgeItemAccessRequestEntity" /> class.
        /// </summary>
        /// <param name="resourceReminderNotificationRepository">The resource reminder notification repository.</param>
        /// <param name="resourceReminderRepositories">The resource reminder repositories.</param>
        public KnowledgeItemAccessRequestEntity(IResourceReminderNotificationRepository resourceReminderNotificationRepository, IEnumerable<IResourceReminderRepository> resourceReminderRepositories)
            : base(resourceReminderNotificationRepository, resourceReminderRepositories)
        {
        }

        /// <summary>
        /// Populates the knowledge item access requests notifications.
        /// </summary>
        public async System.Threading.Tasks.Task PopulateNotificationsAsync()
        {
            // The repository is looked up by its concrete type. A null result means the source is
            // not registered, and the run posts nothing.
            IResourceReminderRepository knowledgeItemAccessRequestRepository = ResourceReminderRepositories[typeof(KnowledgeItemAccessRequestRepository)];
            if (knowledgeItemAccessRequestRepository == null)
            {
                return;
            }

            // Records are mapped with Data forced to true, which only marks that pending access
            // requests exist. The count and discovery time carry over.
            IEnumerable<ResourceReminderNotificationDTO> dataSource =
                await knowledgeItemAccessRequestRepository.PopulateNotificationsAsync().ConfigureAwait(false);

            // The list is built with ToList before AddOrUpdate is called, under the
            // KnowledgeItemAccessRequest type.
            ResourceReminderNotificationRepository.AddOrUpdate(
                dataSource.Select(
                    r => new ResourceReminderNotificationDTO
                    {
                        ResourceId = r.ResourceId,
                        Data = true,
                        TotalRecords = r.TotalRecords,
                        DiscoveredOn = r.DiscoveredOn
                    }).ToList(),
                ResourceReminderNotificationTypes.KnowledgeItemAccessRequest);
        }
    }
}
