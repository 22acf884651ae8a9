/*
 * Schedules the periodic refresh of credit note approval reminders. CreateDurableJob builds a
 * minute-step cron expression from an app setting and registers, under JobId, a call to
 * PopulateNotificationsAsync on IResourceReminderEntityService<CreditNoteApproveEntity>. Any
 * exception while reading the setting or scheduling is sent to the event log, so the method never
 * lets one reach its caller.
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
    /// Scheduling job handler for <see cref="CreditNoteApproveEntity" />.
    /// </summary>
    /// <seealso cref="IDurableJob" />
    public class CreditNoteApproveMonitorDurableJob : IDurableJob
    {
        private const string DefaultCronExpression = "*/{0} * * * *";
        private const int DefaultTimer = 30;
        private const string JobId = "Credit Note Approver Monitor";

        private readonly IJobManager _jobManager;

        /// <summary>
        /// Initializes a new instance of the <see cref="CreditNoteApproveMonitorDurableJob" /> class.
        /// </summary>
        /// <param name="jobManager">The job manager.</param>
        /// <exception cref="System.ArgumentNullException">jobManager</exception>
        public CreditNoteApproveMonitorDurableJob(IJobManager jobManager)
        {
            // The null check runs in the constructor, so CreateDurableJob can use the field
            // without checking it again.
            _jobManager = jobManager ?? throw new ArgumentNullException(nameof(jobManager));
        }

        /// <summary>
        /// Starts the durable job.
        /// </summary>
        public void CreateDurableJob()
        {
            try
            {
                // The setting key names this monitor; TryParse plus the 1 to 60 range check pick
                // the interval.
                string cronExpression = string.Format(
                DefaultCronExpression,
                int.TryParse(ConfigurationManager.AppSettings["ResourceReminder.CreditNoteApproverMonitorDurableJob.Schedule.Minutes"], out int cpUpdaterEmployeeTimeAvailabilityMinuteInterval) &&
                cpUpdaterEmployeeTimeAvailabilityMinuteInterval > 0 &&
                cpUpdaterEmployeeTimeAvailabilityMinuteInterval < 61
                ? cpUpdaterEmployeeTimeAvailabilityMinuteInterval
                : DefaultTimer);

                _jobManager.Schedule<IResourceReminderEntityService<CreditNoteApproveEntity>>(
                    JobId,
                    creditNoteApproveEntity => creditNoteApproveEntity.PopulateNotificationsAsync(),
                    cronExpression);
            }
            catch (Exception ex)
            {
                // The error is logged and swallowed, so the job stays unscheduled and the caller
                // is not told.
                ex.RaiseErrorToEventLog(CPEventSource.WebService, EventLogEntryType.Error);
            }
        }
    }
}
