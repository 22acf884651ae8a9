/*
 * Maps a lock type to a new locker object that does the locking work for that kind of record.
 * Every locker it builds is given the same connection provider that this factory received. Values
 * the switch does not list raise an exception instead of falling back to a default locker.
 */
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.CommonServices.Locking;
using System.ComponentModel;

namespace Albezo.BusinessServices.WebEntities.Locks
{
    /// <inheritdoc />
    public class EntityLockFactory : IEntityLockFactory
    {
        /// <summary>
        /// Passed unchanged to every locker this factory creates, so all lockers share one source
        /// of database connections.
        /// </summary>
        private readonly IConnectionProvider _connectionProvider;

        /// <summary>
        /// Create an instance of a EntityLockFactory
        /// </summary>
        /// <param name="connectionProvider"></param>
        public EntityLockFactory(IConnectionProvider connectionProvider)
        {
            connectionProvider.ArgumentIsNotNull(nameof(connectionProvider));
            _connectionProvider = connectionProvider;
        }

        /// <inheritdoc />
        public IEntityLock Create(RecordLockType entityType)
        {
            // Each call builds a fresh locker, so callers get no shared locker state between
            // calls. RecordLockType.None maps to GenericLocker, which EntityLockProvider uses for
            // releasing locks by record id.
            switch (entityType)
            {
                case RecordLockType.TaskAssignmentOnTask:
                    return new TaskAssignmentLocker(_connectionProvider);
                case RecordLockType.BuildCalendars:
                    return new CalendarLocker(_connectionProvider);
                case RecordLockType.OSLPlanSummary:
                    return new OpportunityServiceLocker(_connectionProvider);
                case RecordLockType.ProjectPlanningWorksheet:
                    return new ProjectPlanningWorksheetLocker(_connectionProvider);
                case RecordLockType.ProjectedResources:
                    return new ProjectedResourceLocker(_connectionProvider);
                case RecordLockType.ProjectTeam:
                    return new ProjectTeamLocker(_connectionProvider);
                case RecordLockType.RequestDemand:
                    return new RequestDemandLocker(_connectionProvider);
                case RecordLockType.ResourceSchedulingWorksheet:
                    return new ResourceSchedulingWorksheetLocker(_connectionProvider);
                case RecordLockType.Task:
                    return new TaskLocker(_connectionProvider);
                case RecordLockType.ServiceScheduler:
                    return new ServiceSchedulerLocker(_connectionProvider);
                case RecordLockType.None:
                    return new GenericLocker(_connectionProvider);
                default:
                    // Reached by any value not listed above, including an integer cast to
                    // RecordLockType that has no named member; the exception carries no message.
                    throw new InvalidEnumArgumentException();
            }
        }
    }
}
