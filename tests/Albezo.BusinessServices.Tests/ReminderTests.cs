/*
 * Schedules two monitor durable jobs through a JobManager over in-memory storage and reads back
 * each job's cron by name. It then runs the approved expense report entity against a recording
 * connection and a fake notification store to see the reminder type it writes under. The store
 * keeps only the type passed to AddOrUpdate. Its other members throw, so the test fails if the
 * entity deletes or reads notifications.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Albezo.BusinessServices.Repositories.ResourceReminder;
using Albezo.BusinessServices.WebEntities.ResourceReminder;
using Albezo.CommonServices.BackgroundJobs;
using Xunit;

namespace Albezo.BusinessServices.Tests
{
    /// <summary>
    /// Reminders: the monitor jobs are scheduled through the job manager with the cron of their setting.
    /// </summary>
    public class ReminderTests
    {
        [Fact]
        public void MonitorJobsAreScheduledWithTheirSettingOrTheDefaultCron()
        {
            // In-memory job storage, so scheduling needs no database.
            var manager = new JobManager(new InMemoryJobStorageProvider());

            new TimeApproveMonitorDurableJob(manager).CreateDurableJob();
            new LateTaskMonitorDurableJob(manager).CreateDurableJob();

            // Every 30 and every 10 minutes in cron notation, looked up by the jobs' names.
            Assert.Equal("*/30 * * * *", manager.GetScheduledJob("Time Approver Monitor").Cron);
            Assert.Equal("*/10 * * * *", manager.GetScheduledJob("Late task Monitor").Cron);
            // A job cannot be built without a manager.
            Assert.Throws<ArgumentNullException>(() => new TimeApproveMonitorDurableJob(null));
        }

        [Fact]
        public void ApprovedExpenseReportsAreStoredUnderTheApprovedType()
        {
            var store = new Store();

            // The repository's query goes to the recording connection and reads empty result sets;
            // the async call is waited on synchronously.
            new ApprovedExpenseReportEntity(store, new[] { new ApprovedExpenseReportRepository(new RecordingConnectionProvider()) })
                .PopulateNotificationsAsync().GetAwaiter().GetResult();

            // The approved expense report reminder reads this type, not a rejection one.
            Assert.Equal(ResourceReminderNotificationTypes.ExpenseReportApproved, store.Types.Single());
        }

        private sealed class Store : IResourceReminderNotificationRepository
        {
            public List<ResourceReminderNotificationTypes> Types { get; } = new List<ResourceReminderNotificationTypes>();

            /// <summary>
            /// Records the type only; the notifications themselves are ignored.
            /// </summary>
            public void AddOrUpdate(IEnumerable<ResourceReminderNotificationDTO> resourceReminderNotifications, ResourceReminderNotificationTypes reminderType) => Types.Add(reminderType);

            public void Delete(Guid resourceId, ResourceReminderNotificationTypes reminderType) => throw new NotSupportedException();

            public void Delete(Guid resourceId) => throw new NotSupportedException();

            public ResourceReminderNotifications Get(Guid resourceId) => throw new NotSupportedException();
        }
    }
}
