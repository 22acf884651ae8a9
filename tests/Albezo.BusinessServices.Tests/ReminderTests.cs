using System;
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
            var manager = new JobManager(new InMemoryJobStorageProvider());

            new TimeApproveMonitorDurableJob(manager).CreateDurableJob();
            new LateTaskMonitorDurableJob(manager).CreateDurableJob();

            Assert.Equal("*/30 * * * *", manager.GetScheduledJob("Time Approver Monitor").Cron);
            Assert.Equal("*/10 * * * *", manager.GetScheduledJob("Late task Monitor").Cron);
            Assert.Throws<ArgumentNullException>(() => new TimeApproveMonitorDurableJob(null));
        }
    }
}
