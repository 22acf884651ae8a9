/*
 * Rebuilds a resource manager's utilization exceptions as background work. Each Initialize
 * overload only enqueues a job through the job manager; the job resolves an ICriteriaInitializer
 * and runs the matching InitializeAsync. The Guid path rereads the manager's criteria and members
 * and recreates the exceptions for the chosen demand types. The CriteriaImpacts path writes each
 * impact and then deletes the demand-change and criteria-impact execution markers.
 */
namespace Albezo.BusinessServices.WebEntities.WorkforcePlanning
{
    using System;
    using System.Linq;
    using System.Threading.Tasks;
    using BusinessServices.Repositories.WorkforcePlanning;
    using BusinessServices.ResourceScheduling;
    using CommonServices.BackgroundJobs;
    using CommonServices.Framework;

    public class CriteriaInitializer : ICriteriaInitializer
    {
        private readonly ICriteriaMembersRepository _criteriaMembersRepository;
        private readonly ICriteriaRepository _criteriaRepository;
        private readonly IJobManager _jobManager;
        private readonly IUnitOfWorkFactory _unitOfWorkFactory;
        private readonly IUtilizationExceptionRepository _utilizationExceptionRepository;
        private readonly IDemandChangeMonitorRepository _demandChangeMonitorRepository;
        private readonly ICriteriaImpactMonitorRepository _criteriaImpactMonitorRepository;

        public CriteriaInitializer(
            IUnitOfWorkFactory unitOfWorkFactory,
            IJobManager jobManager,
            ICriteriaMembersRepository criteriaMembersRepository,
            IUtilizationExceptionRepository utilizationExceptionRepository,
            ICriteriaRepository criteriaRepository,
            IDemandChangeMonitorRepository demandChangeMonitorRepository,
            ICriteriaImpactMonitorRepository criteriaImpactMonitorRepository)
        {
            _unitOfWorkFactory = unitOfWorkFactory ?? throw new ArgumentNullException(nameof(unitOfWorkFactory));
            _jobManager = jobManager ?? throw new ArgumentNullException(nameof(jobManager));
            _criteriaMembersRepository = criteriaMembersRepository ?? throw new ArgumentNullException(nameof(criteriaMembersRepository));
            _utilizationExceptionRepository = utilizationExceptionRepository ?? throw new ArgumentNullException(nameof(utilizationExceptionRepository));
            _criteriaRepository = criteriaRepository ?? throw new ArgumentNullException(nameof(criteriaRepository));
            _demandChangeMonitorRepository = demandChangeMonitorRepository ?? throw new ArgumentNullException(nameof(demandChangeMonitorRepository));
            _criteriaImpactMonitorRepository = criteriaImpactMonitorRepository ?? throw new ArgumentNullException(nameof(criteriaImpactMonitorRepository));
        }

        public void Initialize(Guid resourceManagerId)
        {
            // Returns as soon as the job is queued, and the actual work happens later in
            // InitializeAsync.
            _jobManager.Enqueue<ICriteriaInitializer>(criteriaInitializer => criteriaInitializer.InitializeAsync(resourceManagerId));
        }

        public async Task InitializeAsync(Guid resourceManagerId)
        {
            // An empty id, or a manager with no saved criteria, ends the job without writing
            // anything.
            if (resourceManagerId == default(Guid))
            {
                return;
            }

            // The context is built here because the job receives only the id. It carries a fixed
            // Language value and the manager id as ResourceId.
            var criteria = _criteriaRepository.Get(new ExecutionContext() {Language = "E", ResourceId = resourceManagerId});

            if (criteria == null)
            {
                return;
            }

            var criteriaMembers = (await _criteriaMembersRepository.GetAsync(criteria.ResourceManager.Id)).ToArray();
            // Flags are combined from the criteria. Both switches on gives Calendar |
            // TaskAssignment, and both off leaves None, which is still passed to CreateAsync.
            var demandTypes = DemandType.None;

            if (criteria.CommitDemandCalendar)
            {
                demandTypes |= DemandType.Calendar;
            }

            if (criteria.CommitDemandTaskAssignment)
            {
                demandTypes |= DemandType.TaskAssignment;
            }

            using (var unitOfWork = _unitOfWorkFactory.Create(true))
            {
                // The demand types, overbooked threshold, non-working-day setting and member array
                // go in one call and are committed as one unit of work.
                await _utilizationExceptionRepository.CreateAsync(resourceManagerId, demandTypes, criteria.OverbookedThreshold, criteria.IncludeSysNonWorkingDays, criteriaMembers.ToArray());
                unitOfWork.Commit();
            }
        }

        public void Initialize(CriteriaImpacts criteriaImpacts)
        {
            _jobManager.Enqueue<ICriteriaInitializer>(criteriaInitializer => criteriaInitializer.InitializeAsync(criteriaImpacts));
        }

        public async Task InitializeAsync(CriteriaImpacts criteriaImpacts)
        {
            // Each impact gets its own unit of work and commit. Impacts written before a failure
            // therefore stay committed, and later ones are not attempted.
            if (criteriaImpacts?.Impacts != null && criteriaImpacts.Impacts.Any())
            {
                foreach (var criteriaImpact in criteriaImpacts.Impacts)
                {
                    using (var unitOfWork = _unitOfWorkFactory.Create(true))
                    {
                        await _utilizationExceptionRepository.CreateAsync(criteriaImpact).ConfigureAwait(false);
                        unitOfWork.Commit();
                    }
                }
            }

            //Once the work is done, remove the pending executions.
            await Task.WhenAll(
                _demandChangeMonitorRepository.DeleteAsync(criteriaImpacts.DemandChangeExecutionMarker),
                _criteriaImpactMonitorRepository.DeleteAsync(criteriaImpacts.CriteriaImpactExecutionMarker));
        }
    }
}
