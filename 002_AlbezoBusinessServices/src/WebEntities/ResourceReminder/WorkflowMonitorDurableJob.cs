/*
 * Registers a recurring background job that calls PopulateNotificationsAsync on the workflow
 * reminder service. CreateDurableJob reads an interval in minutes from app settings and turns it
 * into a cron expression. It passes that expression to the job manager under a fixed job ID. Any
 * failure is written to the event log rather than thrown, so startup continues with no job
 * scheduled.
 */
using System;
using System.Configuration;
using System.Linq.Expressions;
using Albezo.CommonServices.BackgroundJobs;
using Albezo.CommonServices.Extensions;

namespace Albezo.BusinessServices.WebEntities.ResourceReminder
{
    /// <summary>
    ///     Handles processing the background job for <see cref="WorkflowResourceReminderEntity" />.
    /// </summary>
    public class WorkflowMonitorDurableJob : IDurableJob
    {
        #region Constants

        private const string DefaultCronExpression = "*/{0} * * * *";
        private const int DefaultTimer = 30;
        private const string JobId = "Resource Reminder Workflow Monitor";
        
        #endregion
        #region Private Members

        private readonly IJobManager _jobManager;

        #endregion
        #region WorkflowMonitorDurableJob.CTor

        /// <summary>
        ///     Initializes a new instance of <see cref="WorkflowMonitorDurableJob" />
        /// </summary>
        /// <param name="jobManager">Provides the ability to work with background jobs.</param>
        public WorkflowMonitorDurableJob(IJobManager jobManager)
        {
            // A null job manager fails at construction rather than when the job is scheduled.
            _jobManager = jobManager ?? throw new ArgumentNullException(nameof(jobManager));
        }

        #endregion
        #region WorkflowMonitorDurableJob.CreateDurableJob

        /// <inheritdoc />
        public void CreateDurableJob()
        {
            try
            {
                int tmpTimer;
                
                // Create a cron expression for the schedule.
                string cronExp = string.Format(DefaultCronExpression,
                                               int.TryParse(ConfigurationManager.AppSettings["ResourceReminder.WorkflowMonitorDurableJob.Schedule.Minutes"], out tmpTimer) && tmpTimer > 0 && tmpTimer < 61
                                                   ? tmpTimer
                                                   : DefaultTimer);

                // Create the actual schedule job
                _jobManager.Schedule<IResourceReminderEntityService<WorkflowResourceReminderEntity>>(JobId,
                                     workflowEntity => workflowEntity.PopulateNotificationsAsync(),
                                     cronExp,
                                     null);
            }
            catch (Exception e)
            {
                // Failures from reading the setting or scheduling the job are swallowed here after
                // logging.
                e.RaiseErrorToEventLog();
            }
        }
        #endregion
    }
}
