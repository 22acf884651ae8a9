/*
 * Refreshes the server-side demand working data after client edits and returns the re-run view.
 * RefreshEntitiesAsync sends visible entities to the resource demand repository and hidden
 * entities with an id to the dependency tasks repository. It then releases locks held on visible
 * locked entities and finally executes the demand view. The other two public methods pass straight
 * through to the actuals and resource demand repositories. Every collaborator is injected and
 * checked with ArgumentIsNotNull in the constructor.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Albezo.BusinessServices.Repositories.ResourceScheduling;
using Albezo.BusinessServices.Repositories.TaskDependency;
using Albezo.BusinessServices.WebEntities.Locks;
using Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandView;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.ResourceScheduling;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.ResourceDemand
{
    public class TempDbDemandHelper : ITempDbDemandHelper
    {
        readonly IDemandActualRepository _demandActualRepository;
        readonly DemandView.IDemandViewEntity _demandViewEntity;
        readonly IDependencyTasksRepository _dependencyTasksRepository;
        readonly IEntityLockProvider _entityLockProvider;
        readonly ResourceDemand.IQueryProvidersFactory _queryProvidersFactory;
        readonly IResourceDemandRepository _resourceDemandRepository;

        public TempDbDemandHelper(
            IResourceDemandRepository resourceDemandRepository,
            IDependencyTasksRepository dependencyTasksRepository,
            ResourceDemand.IQueryProvidersFactory queryProvidersFactory,
            IEntityLockProvider entityLockProvider,
            DemandView.IDemandViewEntity demandViewEntity,
            IDemandActualRepository demandActualRepository)
        {
            demandActualRepository.ArgumentIsNotNull(nameof(demandActualRepository));
            demandViewEntity.ArgumentIsNotNull(nameof(demandViewEntity));
            dependencyTasksRepository.ArgumentIsNotNull(nameof(dependencyTasksRepository));
            entityLockProvider.ArgumentIsNotNull(nameof(entityLockProvider));
            queryProvidersFactory.ArgumentIsNotNull(nameof(queryProvidersFactory));
            resourceDemandRepository.ArgumentIsNotNull(nameof(resourceDemandRepository));

            _demandActualRepository = demandActualRepository;
            _demandViewEntity = demandViewEntity;
            _dependencyTasksRepository = dependencyTasksRepository;
            _entityLockProvider = entityLockProvider;
            _queryProvidersFactory = queryProvidersFactory;
            _resourceDemandRepository = resourceDemandRepository;
        }

        public IEnumerable<DemandActualModel> GetDemandActuals(IExecutionContext executionContext)
        {
            return _demandActualRepository.Get(executionContext);
        }

        public void PreserveClientChanges(Guid resourceId, IEnumerable<ResourceDemandModel> entities)
        {
            _resourceDemandRepository.PreserveClientChanges(resourceId, entities);
        }

        /// <summary>
        /// Every entity must carry a bool under Attributes["Visible"], since the unboxing cast
        /// fails otherwise. "IsLocked" is optional, and a missing value counts as unlocked.
        /// entities is enumerated once per step, so a lazy sequence is re-evaluated each time.
        /// </summary>
        public async Task<IEnumerable<ResourceDemandModel>> RefreshEntitiesAsync(IExecutionContext executionContext, Guid viewId, IEnumerable<ResourceDemandModel> entities)
        {
            executionContext.ArgumentIsNotNull(nameof(executionContext));
            entities.ArgumentIsNotNull(nameof(entities));
            // An empty input returns an empty array without touching any repository, the lock
            // provider or the view.
            if (!entities.Any())
            {
                return new ResourceDemandModel[] { };
            }

            //do not modify the order! results from 'Refresh' procedure are used in 'RemoveDependency'
            _resourceDemandRepository.RefreshTempDbData(executionContext, entities.Where(x => (bool)x.Attributes["Visible"]));
            // For example, take A visible with id 1, B hidden with id 2 and C hidden without an
            // id: the first call gets A, this call gets [2], and C reaches neither.
            _dependencyTasksRepository.RefreshTempDbData(
                executionContext.ResourceId,
                entities
                    .Where(x => x.EntityId.HasValue && !(bool)x.Attributes["Visible"])
                    .Select(x => x.EntityId.GetValueOrDefault()));

            // Only visible entities that have an id and IsLocked true are unlocked, under
            // executionContext.ResourceId.
            _entityLockProvider.ReleaseLock(
                executionContext.ResourceId,
                entities
                .Where(x => x.EntityId.HasValue && (bool)x.Attributes["Visible"] && x.Attributes.TryGetValue("IsLocked", out object a) && (bool)a)
                .Select(x => x.EntityId.GetValueOrDefault()));

            // The view runs last so that its rows reflect all three preceding steps.
            return await _demandViewEntity.ExecuteViewAsync(executionContext, viewId, true);
        }
    }
}
