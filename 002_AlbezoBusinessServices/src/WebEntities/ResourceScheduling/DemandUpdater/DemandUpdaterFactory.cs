/*
 * Builds the demand updater that matches a given demand type and hands each one the shared
 * connection provider. The constructor takes the dependencies once. Create then returns a fresh
 * updater on every call, so updaters that keep per-call state, such as a statement list, are never
 * shared between callers.
 */
using System;
using Albezo.BusinessServices.Repositories.ConfigurableFields;
using Albezo.BusinessServices.ResourceScheduling;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandUpdater
{
    public class DemandUpdaterFactory : IDemandUpdaterFactory
    {
        private readonly IConnectionProvider _connectionProvider;
        private readonly IConfigurableFieldsRepository _configurableFieldsRepository;

        public DemandUpdaterFactory(IConnectionProvider connectionProvider, IConfigurableFieldsRepository configurableFieldsRepository)
        {
            // Both dependencies are validated here, before any updater can be built from them.
            connectionProvider.ArgumentIsNotNull("connectionProvider");
            configurableFieldsRepository.ArgumentIsNotNull("configurableFieldsRepository");

            _connectionProvider = connectionProvider;
            _configurableFieldsRepository = configurableFieldsRepository;
        }

        public IDemandUpdater Create(DemandType demandType)
        {
            switch (demandType)
            {
                case DemandType.Schedule:
                    return new CalendarUpdater(_connectionProvider);

                case DemandType.ProjectedResource:
                    return new ProjectedResourceUpdater(_connectionProvider);

                case DemandType.OpportunityService:
                    return new OpportunityServiceUpdater(_connectionProvider);

                // Only the task assignment updater also receives the configurable fields
                // repository.
                case DemandType.TaskAssignment:
                    return new TaskAssignmentUpdater(_connectionProvider, _configurableFieldsRepository);

                case DemandType.ProjectTeam:
                    return new ProjectTeamUpdater(_connectionProvider);

                case DemandType.RequestDemand:
                    return new RequestDemandUpdater(_connectionProvider);

                // Any demand type without a case here, including enum members added later, throws
                // ArgumentException instead of returning null.
                default:
                    throw new ArgumentException("demandType");
            }
        }
    }
}
