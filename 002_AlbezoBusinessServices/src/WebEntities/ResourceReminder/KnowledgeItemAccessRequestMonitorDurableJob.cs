/*
 * Sets up a repeating job that refreshes knowledge item access request notifications.
 * CreateDurableJob reads a minute count from the app settings, keeps it only when it lies between
 * 1 and 60, builds a cron expression from it, and registers a call to PopulateNotificationsAsync
 * on IResourceReminderEntityService<KnowledgeItemAccessRequestEntity> under JobId. Exceptions
 * thrown while doing so are written to the event log and go no further.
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
    /// Scheduling job handler for <see cref="KnowledgeItemAccessRequestEntity" />.
    /// </summary>
    /// <seealso cref="IDurableJob" />
    public class KnowledgeItemAccessRequestMonitorDurableJob : IDurableJob
    {
        private const string DefaultCronExpression = "*/{0} * * * *";
        private const int DefaultTimer = 30;
        private const string JobId = "Knowledge Item Access Request Monitor";

        private readonly IJobManager _jobManager;

        /// <summary>
        /// Initializes a new instance of the <see cref="KnowledgeItemAccessRequestMonitorDurableJob" /> class.
        /// </summary>
        /// <param name="jobManager">The job manager.</param>
        /// <exception cref="System.ArgumentNullException">jobManager</exception>
        public KnowledgeItemAccessRequestMonitorDurableJob(IJobManager jobManager)
        {
            // Fails fast on a null job manager before any scheduling can be attempted.
            _jobManager = jobManager ?? throw new ArgumentNullException(nameof(jobManager));
        }

        /// <summary>
        /// Starts the durable job.
        /// </summary>
        public void CreateDurableJob()
        {
            try
            {
                // A value must parse as an integer and satisfy 0 < n < 61 to be used; otherwise
                // DefaultTimer is formatted in.
                string cronExpression = string.Format(
                DefaultCronExpression,
                int.TryParse(ConfigurationManager.AppSettings["ResourceReminder.KnowledgeItemAccessRequestMonitorDurableJob.Schedule.Minutes"], out int cpUpdaterEmployeeTimeAvailabilityMinuteInterval) &&
                cpUpdaterEmployeeTimeAvailabilityMinuteInterval > 0 &&
                cpUpdaterEmployeeTimeAvailabilityMinuteInterval < 61
                ? cpUpdaterEmployeeTimeAvailabilityMinuteInterval
                : DefaultTimer);

                _jobManager.Schedule<IResourceReminderEntityService<KnowledgeItemAccessRequestEntity>>(
                    JobId,
                    knowledgeItemAccessRequestEntity => knowledgeItemAccessRequestEntity.PopulateNotificationsAsync(),
                    cronExpression);
            }
            catch (Exception ex)
            {
                // Logged as an error and swallowed, so a failed registration leaves no job and
                // raises nothing.
                ex.RaiseErrorToEventLog(CPEventSource.WebService, EventLogEntryType.Error);
            }
        }
    }
}
