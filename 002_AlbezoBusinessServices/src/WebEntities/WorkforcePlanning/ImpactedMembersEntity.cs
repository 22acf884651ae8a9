/*
 * Collects criteria impacts from the demand-change and criteria-impact monitors and merges them
 * per distinct settings combination. It then passes the merged result, with each source's
 * execution marker, to the criteria initializer. ProcessCriteriaImpactsAsync starts both reads and
 * the unmonitored-resource cleanup together and waits for all three before combining anything. The
 * two public getters pass straight through to their repositories.
 */
using System.Linq;
using System.Threading.Tasks;
using Albezo.BusinessServices.Repositories.WorkforcePlanning;
using MoreLinq;

namespace Albezo.BusinessServices.WebEntities.WorkforcePlanning
{
	public class ImpactedMembersEntity : IImpactedMembersEntity
	{
		private readonly ICriteriaImpactMonitorRepository _criteriaImpactMonitorRepository;
		private readonly ICriteriaInitializer _criteriaInitializer;
		private readonly IDemandChangeMonitorRepository _demandChangeMonitorRepository;

		public ImpactedMembersEntity(
			ICriteriaInitializer criteriaInitializer,
			IDemandChangeMonitorRepository demandChangeMonitorRepository,
			ICriteriaImpactMonitorRepository criteriaImpactMonitorRepository)
		{
			_criteriaInitializer = criteriaInitializer ?? throw new System.ArgumentNullException(nameof(criteriaInitializer));
			_demandChangeMonitorRepository = demandChangeMonitorRepository ?? throw new System.ArgumentNullException(nameof(demandChangeMonitorRepository));
			_criteriaImpactMonitorRepository = criteriaImpactMonitorRepository ?? throw new System.ArgumentNullException(nameof(criteriaImpactMonitorRepository));
		}

		public Task<CriteriaImpacts> GetCriteriaImpactsAsync()
		{
			return _criteriaImpactMonitorRepository.GetCriteriaImpactsAsync();
		}

		public Task<CriteriaImpacts> GetDemandChangesAsync()
		{
			return _demandChangeMonitorRepository.GetDemandChangesAsync();
		}

		public async System.Threading.Tasks.Task ProcessCriteriaImpactsAsync()
		{
			// All three calls start before any await so they run concurrently. WhenAll then waits
			// until every one has finished, including the cleanup, whose result is not used.
			var taskGetDemandChangesAsync = GetDemandChangesAsync();
			var taskGetCriteriaImpactsAsync = GetCriteriaImpactsAsync();
			var taskRemoveUnmonitoredResourcesAsync = RemoveUnmonitoredResourcesAsync();

			await System.Threading.Tasks.Task.WhenAll(taskGetDemandChangesAsync, taskGetCriteriaImpactsAsync, taskRemoveUnmonitoredResourcesAsync).ConfigureAwait(false);

			// The tasks have already completed, so these awaits only unwrap their results.
			var demandChanges = await taskGetDemandChangesAsync.ConfigureAwait(false);
			var criteriaImpacts = await taskGetCriteriaImpactsAsync.ConfigureAwait(false);

			// When both sources return null, nothing is sent to the initializer.
			if (demandChanges == null && criteriaImpacts == null)
			{
				return;
			}

			// A null source contributes no impacts, and demand-change entries come first in the
			// combined list.
			var impacts = demandChanges?.Impacts ?? new System.Collections.Generic.List<CriteriaImpact>();

			impacts.AddRange(criteriaImpacts?.Impacts ?? new System.Collections.Generic.List<CriteriaImpact>());

			// The anonymous key compares all five fields by value. For example, two impacts with
			// the same manager and flags but thresholds of 80 and 100 become two separate
			// aggregated entries.
			var criteriaImpactsAggregated = impacts.ToLookup(x => new
			{
				x.ResourceManager,
				x.CommitDemandTaskAssignment,
				x.CommitDemandCalendar,
				x.OverbookedThreshold,
				x.IncludeSysNonWorkingDays
			}, x => x.ImpactedMembers).Select(x =>
			{
				var criteriaImpact = new CriteriaImpact
				{
					ResourceManager = x.Key.ResourceManager,
					CommitDemandTaskAssignment = x.Key.CommitDemandTaskAssignment,
					CommitDemandCalendar = x.Key.CommitDemandCalendar,
					OverbookedThreshold = x.Key.OverbookedThreshold,
					IncludeSysNonWorkingDays = x.Key.IncludeSysNonWorkingDays
				};

				// Members from every impact in a group are flattened, and DistinctBy keeps only
				// the first occurrence of each ResourceId.
				criteriaImpact.ImpactedMembers.AddRange(x.SelectMany(m => m).DistinctBy(m => m.ResourceId));

				return criteriaImpact;
			}).ToList();

			// A missing source is recorded with a marker of -1 rather than being omitted.
			_criteriaInitializer.Initialize(new CriteriaImpacts
			{
				DemandChangeExecutionMarker = demandChanges?.DemandChangeExecutionMarker ?? -1,
				CriteriaImpactExecutionMarker = criteriaImpacts?.CriteriaImpactExecutionMarker ?? -1,
				Impacts = criteriaImpactsAggregated
			});
		}

		private System.Threading.Tasks.Task RemoveUnmonitoredResourcesAsync()
		{
			return _criteriaImpactMonitorRepository.RemoveUnmonitoredResourcesAsync();
		}
	}
}
