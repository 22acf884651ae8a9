/*
 * Registers a recurring background job that calls ProcessExpiredUtilizationExceptionsAsync on an
 * IUtilizationExceptionEntity on a fixed schedule. A failure while scheduling is written to the
 * event log rather than thrown.
 */
#region Imports

using Albezo.CommonServices.BackgroundJobs;
using Albezo.CommonServices.Extensions;

using System;
using System.Diagnostics;

#endregion

namespace Albezo.BusinessServices.WebEntities.WorkforcePlanning
{
    public class SlidingWindowMaintenanceDurableJob : IDurableJob
    {
        private const string JobId = "WorkforcePlanningSlidingWindowMaintenance";
        /// <summary>
        /// A stepped cron range: minutes 5, 20, 35 and 50 of every hour.
        /// </summary>
        private const string Schedule = "5-59/15 * * * *";
        private readonly IJobManager _jobManager;

        public SlidingWindowMaintenanceDurableJob(IJobManager jobManager)
        {
            _jobManager = jobManager ?? throw new ArgumentNullException(nameof(jobManager));
        }

        public void CreateDurableJob()
        {
            try
            {
                _jobManager.Schedule<IUtilizationExceptionEntity>(JobId, utilizationExceptionEntity => utilizationExceptionEntity.ProcessExpiredUtilizationExceptionsAsync(), Schedule);
            }
            catch (Exception exception)
            {
                exception.RaiseErrorToEventLog(CPEventSource.WorkforcePlanning, EventLogEntryType.Error);
            }
        }
    }
}
