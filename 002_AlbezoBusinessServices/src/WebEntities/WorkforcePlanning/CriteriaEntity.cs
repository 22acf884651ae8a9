/*
 * Validates and saves a resource manager's workforce-planning criteria, then queues a background
 * rebuild of that manager's utilization exceptions, and also turns the saved criteria into a
 * resource-scheduling demand filter. Create and update follow one path. They validate against a
 * rule-set pair and stop if broken rules remain. Otherwise they write through the repository
 * inside a committed unit of work and hand the manager id to the criteria initializer. The filter
 * path reads the criteria and the manager's utilization exceptions, builds a demand criteria
 * record keyed by the manager id, and either adds it or updates the existing one.
 */
namespace Albezo.BusinessServices.WebEntities.WorkforcePlanning
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading.Tasks;
    using BusinessServices.Repositories.WorkforcePlanning;
    using BusinessServices.ResourceScheduling;
    using BusinessServices.WebEntities.ResourceScheduling.DemandCriteria;
    using CommonServices.BO.Globalization;
    using CommonServices.Framework;
    using CommonServices.Shared.NameValueLists;
    using FluentValidation;
    using WebApi.Models;
    using WebApi.Models.ResourceScheduling;
    using WebApi.Models.WorkforcePlanning;

    public class CriteriaEntity : ValidatorBase<CriteriaModel>, ICriteriaEntity
    {
        /// <summary>
        /// Page content id whose text becomes the Name of the demand criteria built by
        /// CreateDemandCriteria.
        /// </summary>
        private const int SaveCriteriaPageContentId = 67048;

        private readonly ICriteriaInitializer _criteriaInitializer;
        private readonly ICriteriaRepository _repository;
        private readonly IUnitOfWorkFactory _unitOfWorkFactory;
        private readonly IDemandCriteriaEntity _demandCriteriaEntity;
        private readonly IResourcesLocationsRepository _resourcesLocationsRepository;
        private readonly IUtilizationExceptionEntity _utilizationExceptionEntity;
        private readonly IPageContentNameValueList _pageContentNameValueList;

        /// <summary>
        /// Every dependency is required, and a null one throws ArgumentNullException. The validator
        /// is passed to ValidatorBase through base(validator), which runs before the null check
        /// below.
        /// </summary>
        public CriteriaEntity(
            IUnitOfWorkFactory unitOfWorkFactory,
            ICriteriaRepository repository,
            IValidator<CriteriaModel> validator,
            ICriteriaInitializer criteriaInitializer,
            IDemandCriteriaEntity demandCriteriaEntity,
            IResourcesLocationsRepository resourcesLocationsRepository,
            IUtilizationExceptionEntity utilizationExceptionEntity,
            IPageContentNameValueList pageContentNameValueList) : base(validator)
        {
            if (validator == null)
            {
                throw new ArgumentNullException(nameof(validator));
            }

            _unitOfWorkFactory = unitOfWorkFactory ?? throw new ArgumentNullException(nameof(unitOfWorkFactory));
            _repository = repository ?? throw new ArgumentNullException(nameof(repository));
            _criteriaInitializer = criteriaInitializer ?? throw new ArgumentNullException(nameof(criteriaInitializer));
            _demandCriteriaEntity = demandCriteriaEntity ?? throw new ArgumentNullException(nameof(demandCriteriaEntity));
            _resourcesLocationsRepository = resourcesLocationsRepository ?? throw new ArgumentNullException(nameof(resourcesLocationsRepository));
            _utilizationExceptionEntity = utilizationExceptionEntity ?? throw new ArgumentNullException(nameof(utilizationExceptionEntity));
            _pageContentNameValueList = pageContentNameValueList ?? throw new ArgumentNullException(nameof(pageContentNameValueList));
        }

        /// <summary>
        /// Validates with the Default and Create rule sets and stores through the repository's
        /// AddAsync. UpdateAsync differs only in using the Update rule set and the repository's
        /// UpdateAsync.
        /// </summary>
        public async Task<CriteriaModel> CreateAsync(CriteriaModel entity, ExecutionContext executionContext)
        {
            return await CreateUpdateCriteriaAsync(
                entity,
                executionContext,
                EnumValidationRuleSets.Default | EnumValidationRuleSets.Create,
                _repository.AddAsync);
        }

        /// <summary>
        /// Removes the given manager's criteria inside a unit of work, and the delete is committed
        /// before the unit of work is disposed.
        /// </summary>
        public async Task DeleteAsync(Guid resourceManagerId)
        {
            CommonServices.Extensions.ObjectExtensions.ArgumentIsNotNull(resourceManagerId, nameof(resourceManagerId));

            using (var unitOfWork = _unitOfWorkFactory.Create(true))
            {
                await _repository.DeleteAsync(resourceManagerId);
                unitOfWork.Commit();
            }
        }

        public CriteriaModel Get(ExecutionContext executionContext)
        {
            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }

            // Returns whatever the repository yields for the context. CreateUpdateRSWFilterAsync
            // reads ResourceManager.Id and DaysFromToday from this result.
            return _repository.Get(executionContext);
        }

        public IEnumerable<CriteriaPriority> GetPriority(IExecutionContext executionContext)
        {
            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }

            // Priority entries come straight from the repository for the caller's context, with no
            // sorting or filtering here.
            return _repository.GetPriority(executionContext);
        }

        public async Task<CriteriaModel> UpdateAsync(CriteriaModel entity, ExecutionContext executionContext)
        {
            return await CreateUpdateCriteriaAsync(
                entity,
                executionContext,
                EnumValidationRuleSets.Default | EnumValidationRuleSets.Update,
                _repository.UpdateAsync);
        }

        /// <summary>
        /// Shared body of CreateAsync and UpdateAsync, where respositoryAction is the repository
        /// method that writes the entity. Its returned model is discarded, so the caller always
        /// gets back the instance it passed in, whether or not it was saved.
        /// </summary>
        private async Task<CriteriaModel> CreateUpdateCriteriaAsync(
            CriteriaModel entity,
            ExecutionContext executionContext,
            EnumValidationRuleSets ruleSets,
            Func<CriteriaModel, IExecutionContext, Task<CriteriaModel>> respositoryAction)
        {
            if (entity == null)
            {
                throw new ArgumentNullException(nameof(entity));
            }

            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }

            if (respositoryAction == null)
            {
                throw new ArgumentNullException(nameof(respositoryAction));
            }

            // ValidateEntity fills BrokenRules from ValidatorBase. When any rules are broken, the
            // entity comes back unsaved and no initialization job is queued, so the returned value
            // alone does not show whether the save happened.
            ValidateEntity(entity, executionContext, ruleSets);

            if (BrokenRules.Any())
            {
                return entity;
            }

            using (var unitOfWork = _unitOfWorkFactory.Create(true))
            {
                // Commit runs only after the awaited write completes, so an exception from the
                // write leaves the unit of work uncommitted when it is disposed.
                await respositoryAction(entity, executionContext);
                unitOfWork.Commit();
            }

            // Queues a background job instead of rebuilding now. The job is queued only after the
            // commit, and it rereads the criteria by manager id rather than using this entity.
            _criteriaInitializer.Initialize(entity.ResourceManager.Id);

            return entity;
        }

        /// <summary>
        /// Builds the demand filter for a manager without saving it. Its Id is the manager id, so
        /// each manager has one such filter; CreatedBy is the calling resource and UpdatedBy is the
        /// manager.
        /// </summary>
        private DemandCriteriaModel CreateDemandCriteria(
            CriteriaModel criteriaModel,
            ExecutionContext executionContext,
            IEnumerable<IdentityModel<Guid>> resources)
        {
            if (criteriaModel == null)
            {
                throw new ArgumentNullException(nameof(criteriaModel));
            }

            // Fetches the filter's display name from page content using the single id in the
            // array.
            var pageContent = _pageContentNameValueList.GetPageContentStrings(
                new[] { SaveCriteriaPageContentId });

            // Every location returned by the repository goes into ResourceLocationCriteria without
            // filtering.
            var assigningLocations = _resourcesLocationsRepository.Get();
            return new DemandCriteriaModel
            {
                Id = criteriaModel.ResourceManager.Id,
                CreatedBy = new IdentityModel<Guid> { Id = executionContext.ResourceId },
                UpdatedBy = new IdentityModel<Guid> { Id = criteriaModel.ResourceManager.Id },
                Name = pageContent.GetPageContentValue(SaveCriteriaPageContentId),
                Shared = false,
                DaysToDisplay = criteriaModel.DaysFromToday,
                WorkgroupCriteria = new WebApi.Models.ResourceScheduling.WorkgroupCriteriaModel
                {
                },
                ResourceCriteria = new WebApi.Models.ResourceScheduling.ResourceCriteriaModel(resources),
                FunctionCriteria = new FunctionCriteriaModel(new List<IdentityModel<Guid>>())
                {
                    IncludePrimaryFunctions = false,
                },
                DemandTypeCriteria = new List<DemandTypeCriteriaModel>
                {
                    new DemandTypeCriteriaModel
                    {
                        // Only committed Calendar and TaskAssignment demand is included, and
                        // non-committed demand of both types is excluded.
                        DemandType = DemandType.Calendar,
                        Committed = true,
                        NonCommitted = false,
                    },
                    new DemandTypeCriteriaModel
                    {
                        DemandType = DemandType.TaskAssignment,
                        Committed = true,
                        NonCommitted = false,
                    },
                },
                ResourceRequestStatusCriteria = new ResourceRequestStatusCriteriaModel(),
                ResourceLocationCriteria = new ResourceLocationCriteriaModel(assigningLocations),
            };
        }

        /// <summary>
        /// Builds the manager's demand filter from the saved criteria and then adds or updates it.
        /// The resources come from the utilization exceptions, and a null result becomes an empty
        /// array so ResourceCriteriaModel always receives a sequence.
        /// </summary>
        public async Task<DemandCriteriaModel> CreateUpdateRSWFilterAsync(ExecutionContext executionContext)
        {
            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }

            // An empty Guid and false are passed as the GetAsync arguments. Each exception row
            // becomes an identity holding its resource id and name; there is no Distinct, so a
            // resource with several rows is listed once per row.
            var resources = (await _utilizationExceptionEntity.GetAsync(executionContext, default(Guid), false))?.Select(x => new IdentityModel<Guid>()
            {
                Id = x.ResourceId,
                Name = x.ResourceName,
            });

            var criteriaModel = Get(executionContext);
            // The filter is built before the unit of work opens, so the page-content and location
            // reads happen outside it.
            var criteria = CreateDemandCriteria(criteriaModel, executionContext, resources ?? new IdentityModel<Guid>[0]);

            using (var unitOfWork = _unitOfWorkFactory.Create(true))
            {
                var args = new DemandCriteriaArgs
                {
                    ResourceId = criteriaModel.ResourceManager.Id,
                    Id = criteriaModel.ResourceManager.Id,
                };

                // Update is chosen when Get for the manager returns a record whose Id is the
                // manager's id, and Add is chosen otherwise. The model returned by Add or Update
                // replaces the built one and is what the method returns.
                criteria = _demandCriteriaEntity.Get(args).Any(x => x.Id == criteriaModel.ResourceManager.Id) ? _demandCriteriaEntity.Update(criteria) : _demandCriteriaEntity.Add(criteria);

                unitOfWork.Commit();
            }

            return criteria;
        }
    }
}
