/*
 * Registers a recurring job that refreshes approved expense report notifications. CreateDurableJob
 * reads a minute interval from the app settings, turns it into a cron expression, and passes the
 * job manager the JobId, that expression and a call to PopulateNotificationsAsync on
 * IResourceReminderEntityService<ApprovedExpenseReportEntity>. Any exception raised while
 * scheduling is written to the event log instead of reaching the caller.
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
    /// Scheduling job handler for <see cref="ApprovedExpenseReportEntity" />.
    /// </summary>
    /// <seealso cref="IDurableJob" />
    public class ApprovedExpenseReportMonitorDurableJob : IDurableJob
    {
        private const string DefaultCronExpression = "*/{0} * * * *";
        private const int DefaultTimer = 30;
        private const string JobId = "Approved Expense Report Monitor";

        private readonly IJobManager _jobManager;

        /// <summary>
        /// Initializes a new instance of the <see cref="ApprovedExpenseReportMonitorDurableJob" /> class.
        /// </summary>
        /// <param name="jobManager">The job manager.</param>
        /// <exception cref="System.ArgumentNullException">jobManager</exception>
        public ApprovedExpenseReportMonitorDurableJob(IJobManager jobManager)
        {
            // A null job manager fails here, at construction, rather than later in
            // CreateDurableJob.
            _jobManager = jobManager ?? throw new ArgumentNullException(nameof(jobManager));
        }

        /// <summary>
        /// Starts the durable job.
        /// </summary>
        public void CreateDurableJob()
        {
            try
            {
                string cronExpression = string.Format(
                DefaultCronExpression,
                int.TryParse(ConfigurationManager.AppSettings["ResourceReminder.ApprovedExpenseReportMonitorDurableJob.Schedule.Minutes"], out int cpUpdaterEmployeeTimeAvailabilityMinuteInterval) &&
                cpUpdaterEmployeeTimeAvailabilityMinuteInterval > 0 &&
                cpUpdaterEmployeeTimeAvailabilityMinuteInterval < 61
                ? cpUpdaterEmployeeTimeAvailabilityMinuteInterval
                : DefaultTimer);

                _jobManager.Schedule<IResourceReminderEntityService<ApprovedExpenseReportEntity>>(
                    JobId,
                    approvedExpenseReport => approvedExpenseReport.PopulateNotificationsAsync(),
                    cronExpression);
            }
            catch (Exception ex)
            {
                // Scheduling failures are logged as errors under the web service source and not
                // rethrown.
                ex.RaiseErrorToEventLog(CPEventSource.WebService, EventLogEntryType.Error);
            }
        }
    }
}
