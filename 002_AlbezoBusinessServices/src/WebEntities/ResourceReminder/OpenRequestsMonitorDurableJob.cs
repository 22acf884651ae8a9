/*
 * Schedules the periodic open requests refresh. CreateDurableJob turns an app-setting minute
 * interval into a cron expression and registers a call to PopulateNotificationsAsync on
 * IResourceReminderEntityService<OpenRequestsEntity> with the job manager under JobId. Errors
 * while reading the setting or scheduling are written to the event log rather than thrown.
 */
using System;
using System.Configuration;
using System.Diagnostics;
using Albezo.BusinessServices.Repositories.ResourceReminder;
using Albezo.CommonServices.BackgroundJobs;
using Albezo.CommonServices.Extensions;

namespace Albezo.BusinessServices.WebEntities.ResourceReminder
{
    /// <summary>
    /// Scheduling job handler for <see cref="OpenRequestsEntity" />.
    /// </summary>
    /// <seealso cref="IDurableJob" />
    public class OpenRequestsMonitorDurableJob : IDurableJob
    {
        private const string DefaultCronExpression = "*/{0} * * * *";
        private const int DefaultTimer = 30;
        private const string JobId = "Open Requests Monitor";

        private readonly IJobManager _jobManager;

        /// <summary>
        /// Initializes a new instance of the <see cref="OpenRequestsMonitorDurableJob" /> class.
        /// </summary>
        /// <param name="jobManager">The job manager.</param>
        /// <exception cref="System.ArgumentNullException">jobManager</exception>
        public OpenRequestsMonitorDurableJob(IJobManager jobManager)
        {
            // The constructor rejects a null job manager immediately.
            _jobManager = jobManager ?? throw new ArgumentNullException(nameof(jobManager));
        }

        /// <summary>
        /// Starts the durable job.
        /// </summary>
        public void CreateDurableJob()
        {
            try
            {
                // The interval comes from the OpenRequestsMonitorDurableJob setting; any value
                // that fails TryParse or the range check falls back to DefaultTimer.
                string cronExpression = string.Format(
                DefaultCronExpression,
                int.TryParse(ConfigurationManager.AppSettings["ResourceReminder.OpenRequestsMonitorDurableJob.Schedule.Minutes"], out int cpUpdaterEmployeeTimeAvailabilityMinuteInterval) &&
                cpUpdaterEmployeeTimeAvailabilityMinuteInterval > 0 &&
                cpUpdaterEmployeeTimeAvailabilityMinuteInterval < 61
                ? cpUpdaterEmployeeTimeAvailabilityMinuteInterval
                : DefaultTimer);

                _jobManager.Schedule<IResourceReminderEntityService<OpenRequestsEntity>>(
                    JobId,
                    openRequestsEntity => openRequestsEntity.PopulateNotificationsAsync(),
                    cronExpression);
            }
            catch (Exception ex)
            {
                // Caught and logged as an error, so startup continues without this job.
                ex.RaiseErrorToEventLog(CPEventSource.WebService, EventLogEntryType.Error);
            }
        }
    }
}
