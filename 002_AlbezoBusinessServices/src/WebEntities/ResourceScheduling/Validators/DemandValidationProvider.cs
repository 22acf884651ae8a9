/*
 * Builds the list of demand validators for one execution context. The demand types either come
 * from a repository or are passed in, and they are folded into one flag value. That value is
 * turned into per-type settings that decide which validators are created. Every validator shares
 * the error-code lookup and the execution context, and each gets its own repository. A common
 * validator leads any non-empty list, and a resource leveling validator is added whenever the
 * server setting enables it, whatever the demand types. Each call builds new validator instances.
 */
using Albezo.BusinessServices.Repositories.ResourceScheduling;
using Albezo.BusinessServices.ResourceScheduling;
using Albezo.BusinessServices.WebEntities.Locks;
using Albezo.CommonServices;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.CommonServices.Shared;
using System.Collections.Generic;
using System.Linq;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.Validators
{
    public class DemandValidationProvider : IDemandValidationProvider
    {
        /// <summary>
        /// The provider itself queries only the demand and server settings repositories; the other
        /// dependencies are kept only to be handed to the validators built in LoadDemandValidators.
        /// </summary>
        private readonly IApiErrorCodes _apiErrorCodes;
        private readonly ICalendarValidatorRepository _calendarValidatorRepository;
        private readonly ICommonValidatorRepository _commonValidatorRepository;
        private readonly IDemandValidationProviderRepository _demandValidationProviderRepository;
        private readonly IEntityLockProvider _entityLockProvider;
        private readonly IOpportunityServicesValidatorRepository _opportunityServicesValidatorRepository;
        private readonly IProjectedResourceValidatorRepository _projectedResourceValidatorRepository;
        private readonly IProjectTeamValidatorRepository _projectTeamValidatorRepository;
        private readonly IResourceLevelingValidatorRepository _resourceLevelingValidatorRepository;
        private readonly IServerSettingsInfoRepository _serverSettingsInfoRepository;
        private readonly ITaskAssignmentValidatorRepository _taskAssignmentValidatorRepository;

        public DemandValidationProvider(IApiErrorCodes apiErrorCodes,
                                        IServerSettingsInfoRepository serverSettingsInfoRepository,
                                        IDemandValidationProviderRepository demandValidationProviderRepository,
                                        ICommonValidatorRepository commonValidatorRepository,
                                        ITaskAssignmentValidatorRepository taskAssignmentValidatorRepository,
                                        IOpportunityServicesValidatorRepository opportunityServicesValidatorRepository,
                                        IProjectedResourceValidatorRepository projectedResourceValidatorRepository,
                                        IProjectTeamValidatorRepository projectTeamValidatorRepository,
                                        ICalendarValidatorRepository calendarValidatorRepository,
                                        IResourceLevelingValidatorRepository resourceLevelingValidatorRepository,
                                        IEntityLockProvider entityLockProvider)
        {
            // All eleven dependencies are checked before any field is assigned.
            apiErrorCodes.ArgumentIsNotNull("apiErrorCodes");
            serverSettingsInfoRepository.ArgumentIsNotNull("serverSettingsInfoRepository");
            demandValidationProviderRepository.ArgumentIsNotNull("demandValidationProviderRepository");
            commonValidatorRepository.ArgumentIsNotNull("commonValidatorRepository");
            taskAssignmentValidatorRepository.ArgumentIsNotNull("taskAssignmentValidatorRepository");
            opportunityServicesValidatorRepository.ArgumentIsNotNull("opportunityServicesValidatorRepository");
            projectedResourceValidatorRepository.ArgumentIsNotNull("projectedResourceValidatorRepository");
            projectTeamValidatorRepository.ArgumentIsNotNull("projectTeamValidatorRepository");
            resourceLevelingValidatorRepository.ArgumentIsNotNull("resourceLevelingValidatorRepository");
            calendarValidatorRepository.ArgumentIsNotNull("calendarValidatorRepository");
            entityLockProvider.ArgumentIsNotNull("entityLockProvider");

            _apiErrorCodes = apiErrorCodes;
            _serverSettingsInfoRepository = serverSettingsInfoRepository;
            _demandValidationProviderRepository = demandValidationProviderRepository;
            _commonValidatorRepository = commonValidatorRepository;
            _taskAssignmentValidatorRepository = taskAssignmentValidatorRepository;
            _opportunityServicesValidatorRepository = opportunityServicesValidatorRepository;
            _projectedResourceValidatorRepository = projectedResourceValidatorRepository;
            _projectTeamValidatorRepository = projectTeamValidatorRepository;
            _calendarValidatorRepository = calendarValidatorRepository;
            _resourceLevelingValidatorRepository = resourceLevelingValidatorRepository;
            _entityLockProvider = entityLockProvider;
        }

        /// <summary>
        /// Takes the demand types from the repository for this context rather than from the caller.
        /// </summary>
        public IEnumerable<IDemandValidator> GetValidators(IExecutionContext executionContext)
        {
            executionContext.ArgumentIsNotNull(nameof(executionContext));

            var demandType = DemandType.None;
            // Each returned demand type is OR-ed into one value starting from None. Duplicates
            // change nothing, and an empty result leaves None, so every per-type setting below
            // comes out false.
            demandType = _demandValidationProviderRepository.Get(executionContext).Aggregate(demandType, (current, demand) => current | demand);
            return LoadDemandValidators(executionContext, demandType);
        }

        /// <summary>
        /// Works like the other overload, but the caller supplies the types; for example {Calendar,
        /// TaskAssignment} folds to Calendar | TaskAssignment.
        /// </summary>
        public IEnumerable<IDemandValidator> GetValidators(IExecutionContext executionContext, IEnumerable<DemandType> demandTypes)
        {
            executionContext.ArgumentIsNotNull(nameof(executionContext));
            demandTypes.ArgumentIsNotNull(nameof(demandTypes));

            var demandType = DemandType.None;
            demandType = demandTypes.Aggregate(demandType, (current, demand) => current | demand);
            return LoadDemandValidators(executionContext, demandType);
        }

        /// <summary>
        /// Example: for Calendar | TaskAssignment, and provided ValidateDemand holds, the list is
        /// Common, TaskAssignment, ProjectTeam, Calendar, plus ResourceLeveling when the server
        /// enables it.
        /// </summary>
        private IEnumerable<IDemandValidator> LoadDemandValidators(IExecutionContext executionContext, DemandType demandType)
        {
            // Each setting is true only when every bit of its flag is present in the combined
            // value. Request sets a setting here but gets no validator of its own below.
            var settings = new DemandValidationSettings()
            {
                ValidateCalendars = (demandType & DemandType.Calendar) == DemandType.Calendar,
                ValidateProjectedResources = (demandType & DemandType.ProjectedResource) == DemandType.ProjectedResource,
                ValidateOpportunityServices = (demandType & DemandType.OpportunityService) == DemandType.OpportunityService,
                ValidateTaskAssignments = (demandType & DemandType.TaskAssignment) == DemandType.TaskAssignment,
                ValidateProjectTeams = (demandType & DemandType.ProjectTeam) == DemandType.ProjectTeam,
                ValidateRequestDemands = (demandType & DemandType.Request) == DemandType.Request
            };

            // Returning here happens before the server settings are read, so no resource leveling
            // validator is produced either.
            if (!settings.ValidateDemand)
            {
                return new List<IDemandValidator>();
            }

            // The common validator is the only one given the entity lock provider, and it always
            // comes first.
            var demandValidatorList = new List<IDemandValidator> { new CommonValidator(_apiErrorCodes, executionContext, _commonValidatorRepository, _entityLockProvider) };

            // Task assignments bring project team validation with them. The else-if keeps the list
            // to a single ProjectTeamValidator when both flags are set.
            if (settings.ValidateTaskAssignments)
            {
                demandValidatorList.Add(new TaskAssignmentValidator(_apiErrorCodes, executionContext, _taskAssignmentValidatorRepository));
                demandValidatorList.Add(new ProjectTeamValidator(_apiErrorCodes, executionContext, _projectTeamValidatorRepository));
            }
            else if (settings.ValidateProjectTeams)
            {
                demandValidatorList.Add(new ProjectTeamValidator(_apiErrorCodes, executionContext, _projectTeamValidatorRepository));
            }

            if (settings.ValidateOpportunityServices)
            {
                demandValidatorList.Add(new OpportunityServiceValidator(_apiErrorCodes, executionContext, _opportunityServicesValidatorRepository));
            }

            if (settings.ValidateProjectedResources)
            {
                demandValidatorList.Add(new ProjectedResourceValidator(_apiErrorCodes, executionContext, _projectedResourceValidatorRepository));
            }

            if (settings.ValidateCalendars)
            {
                demandValidatorList.Add(new CalendarValidator(_apiErrorCodes, executionContext, _calendarValidatorRepository));
            }

            // Server settings are read on every call rather than cached in this class.
            if (_serverSettingsInfoRepository.Get().EnableResourceLeveling)
            {
                demandValidatorList.Add(new ResourceLevelingValidator(_apiErrorCodes, executionContext, _resourceLevelingValidatorRepository));
            }

            return demandValidatorList;
        }
    }
}
