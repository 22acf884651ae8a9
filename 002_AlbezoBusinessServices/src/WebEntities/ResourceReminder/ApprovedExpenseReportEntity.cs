using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Albezo.BusinessServices.Repositories.ResourceReminder;
using Albezo.CommonServices.Notifications;

namespace Albezo.BusinessServices.WebEntities.ResourceReminder
{
    /// <summary>
    /// The approved expense report insight entity implementation.
    /// </summary>
    /// <seealso cref="IResourceReminderEntity" />
    public class ApprovedExpenseReportEntity : ResourceReminderEntityBase, IResourceReminderEntity
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="ApprovedExpenseReportEntity" /> class.
        /// </summary>
        /// <param name="resourceReminderNotificationRepository">The resource reminder notification repository.</param>
        /// <param name="resourceReminderRepositories">The resource reminder repositories.</param>
        public ApprovedExpenseReportEntity(IResourceReminderNotificationRepository resourceReminderNotificationRepository, IEnumerable<IResourceReminderRepository> resourceReminderRepositories)
            : base(resourceReminderNotificationRepository, resourceReminderRepositories)
        {
        }

        /// <summary>
        /// Populates the approved expense report notifications.
        /// </summary>
        public async System.Threading.Tasks.Task PopulateNotificationsAsync()
        {
            // The repository is looked up by its concrete type. A null result means no expense
            // report source is registered, and the run posts nothing.
            IResourceReminderRepository approvedExpenseReportRepository = ResourceReminderRepositories[typeof(ApprovedExpenseReportRepository)];
            if (approvedExpenseReportRepository == null)
            {
                return;
            }

            // Each record becomes a notification that only flags presence with Data = true. The
            // source's own Data value is not carried over.
            IEnumerable<ResourceReminderNotificationDTO> dataSource =
                await approvedExpenseReportRepository.PopulateNotificationsAsync().ConfigureAwait(false);

            // The list is built with ToList before AddOrUpdate is called. The notification type
            // used here is ExpenseReportApproved, the one the approved expense report reminder reads.
            ResourceReminderNotificationRepository.AddOrUpdate(
                dataSource.Select(
                    r => new ResourceReminderNotificationDTO
                    {
                        ResourceId = r.ResourceId,
                        Data = true,
                        TotalRecords = r.TotalRecords,
                        DiscoveredOn = r.DiscoveredOn
                    }).ToList(),
                ResourceReminderNotificationTypes.ExpenseReportApproved);
        }
    }
}
