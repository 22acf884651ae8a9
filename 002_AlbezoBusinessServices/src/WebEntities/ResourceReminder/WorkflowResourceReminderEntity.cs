/*
 * Reads workflow reminder rows from the workflow repository and sorts them into four notification
 * types by the text of each row's Data value. A row matches when that text equals REQUEST,
 * RESOURCEREQUEST, OPPORTUNITY or PROJECT, ignoring case. Each match becomes a new DTO with Data
 * set to true, keeping ResourceId, TotalRecords and DiscoveredOn, and goes to AddOrUpdate with its
 * type. Rows with any other Data text are dropped. The results are read into a list once, so the
 * repository is queried a single time and the list is filtered four times.
 */
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Albezo.BusinessServices.Repositories.ResourceReminder;
using Albezo.BusinessServices.WebEntities.Locks;
using Albezo.CommonServices.Notifications;

namespace Albezo.BusinessServices.WebEntities.ResourceReminder
{
    /// <inheritdoc />
    public class WorkflowResourceReminderEntity : ResourceReminderEntityBase, IResourceReminderEntity
    {
        #region WorkflowResourceReminderEntity.CTOR

        /// <inheritdoc />
        public WorkflowResourceReminderEntity(IResourceReminderNotificationRepository resourceReminderNotificationRepository, IEnumerable<IResourceReminderRepository> resourceReminderRepositories)
            : base(resourceReminderNotificationRepository, resourceReminderRepositories)
        {
        }

        #endregion

        #region WorkflowResourceReminderEntity.PopulateNotifications

        /// <inheritdoc />
        public async System.Threading.Tasks.Task PopulateNotificationsAsync()
        {
            // get the repository
            if (!(ResourceReminderRepositories[typeof(WorkflowResourceReminderRepository)] is IResourceReminderRepository repo))
            {
                // If the entry found for the workflow repository type is null or not an
                // IResourceReminderRepository, no notifications are written.
                return;
            }

            // Load the repo for resource reminders
            List<ResourceReminderNotificationDTO> myNotifications = (await repo.PopulateNotificationsAsync().ConfigureAwait(false)).ToList();

            // Populate request notifications.
            ResourceReminderNotificationRepository.AddOrUpdate(myNotifications.Where(r => string.Equals(r.Data.ToString(), "REQUEST", System.StringComparison.OrdinalIgnoreCase))
                                                                              .Select(r => new ResourceReminderNotificationDTO
                                                                              {
                                                                                  ResourceId = r.ResourceId,
                                                                                  Data = true,
                                                                                  TotalRecords = r.TotalRecords,
                                                                                  DiscoveredOn = r.DiscoveredOn
                                                                              }),
                                                               ResourceReminderNotificationTypes.ResourceRequestsToReview);

            // The match is exact, ignoring case, so "ResourceRequest" goes only here and never to
            // the REQUEST type; each row reaches at most one type. Example: Data "resourcerequest"
            // with TotalRecords 4 becomes a PlannedResourceAddition DTO with Data true and
            // TotalRecords 4.
            ResourceReminderNotificationRepository.AddOrUpdate(myNotifications.Where(r => string.Equals(r.Data.ToString(), "RESOURCEREQUEST", System.StringComparison.OrdinalIgnoreCase))
                                                                              .Select(r => new ResourceReminderNotificationDTO
                                                                              {
                                                                                  ResourceId = r.ResourceId,
                                                                                  Data = true,
                                                                                  TotalRecords = r.TotalRecords,
                                                                                  DiscoveredOn = r.DiscoveredOn
                                                                              }),
                                                               ResourceReminderNotificationTypes.PlannedResourceAddition);

            // Rows whose Data is "Opportunity", in any case, become
            // PlannedOpportunityBudgetAddition notifications, keeping the same resource, count and
            // discovery time.
            ResourceReminderNotificationRepository.AddOrUpdate(myNotifications.Where(r => string.Equals(r.Data.ToString(), "OPPORTUNITY", System.StringComparison.OrdinalIgnoreCase))
                                                                              .Select(r => new ResourceReminderNotificationDTO
                                                                              {
                                                                                  ResourceId = r.ResourceId,
                                                                                  Data = true,
                                                                                  TotalRecords = r.TotalRecords,
                                                                                  DiscoveredOn = r.DiscoveredOn
                                                                              }),
                                                               ResourceReminderNotificationTypes.PlannedOpportunityBudgetAddition);
            // Rows whose Data is "Project", in any case, become PlannedProjectAddition
            // notifications. Select runs lazily, so the new DTOs are created only when AddOrUpdate
            // enumerates the sequence. The four AddOrUpdate calls run one after another and none
            // is awaited.
            ResourceReminderNotificationRepository.AddOrUpdate(myNotifications.Where(r => string.Equals(r.Data.ToString(), "PROJECT", System.StringComparison.OrdinalIgnoreCase))
                                                                              .Select(r => new ResourceReminderNotificationDTO
                                                                              {
                                                                                  ResourceId = r.ResourceId,
                                                                                  Data = true,
                                                                                  TotalRecords = r.TotalRecords,
                                                                                  DiscoveredOn = r.DiscoveredOn
                                                                              }),
                                                               ResourceReminderNotificationTypes.PlannedProjectAddition);
        }
        #endregion
    }
}
