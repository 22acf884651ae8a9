/*
 * Registers a recurring background job that calls ProcessCriteriaImpactsAsync on an
 * IImpactedMembersEntity every few minutes. The minute interval comes from app settings and falls
 * back to 10. Any failure while scheduling is written to the event log rather than thrown to the
 * caller.
 */
#region Imports

using Albezo.CommonServices.BackgroundJobs;
using Albezo.CommonServices.Extensions;

using System;
using System.Configuration;
using System.Diagnostics;

#endregion

namespace Albezo.BusinessServices.WebEntities.WorkforcePlanning
{
    public class DemandChangeMonitorDurableJob : IDurableJob
    {
        private const string DefaultCronExpression = "*/{0} * * * *";
        private const int DefaultTimer = 10;
        private const string JobId = "WorkforcePlanningDemandChangeMonitor";
        private readonly IJobManager _jobManager;

        public DemandChangeMonitorDurableJob(IJobManager jobManager)
        {
            _jobManager = jobManager ?? throw new ArgumentNullException(nameof(jobManager));
        }

        public void CreateDurableJob()
        {
            try
            {
                string schedule;
                int timer;

                schedule = string.Format(DefaultCronExpression, int.TryParse(ConfigurationManager.AppSettings["WorkforcePlanning.DemandChangeMonitorDurableJob.Schedule.Minutes"], out timer) && timer > 0 && timer < 61 ? timer : DefaultTimer);
                _jobManager.Schedule<IImpactedMembersEntity>(JobId, impactedMembersEntity => impactedMembersEntity.ProcessCriteriaImpactsAsync(), schedule);
            }
            catch (Exception exception)
            {
                exception.RaiseErrorToEventLog(CPEventSource.WorkforcePlanning, EventLogEntryType.Error);
            }
        }
    }
}
