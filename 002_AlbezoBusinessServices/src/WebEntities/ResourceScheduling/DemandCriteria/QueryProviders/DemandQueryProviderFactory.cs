/*
 * Builds the demand query objects and the provider that serves them. Create(DemandQueriesArgs)
 * maps each requested kind to its query class and collects one instance per kind. That dictionary
 * then goes into DemandQueryProviderArgs.DemandQueries, together with the workgroup settings,
 * before Create(DemandQueryProviderArgs) is called, because the provider constructor checks both.
 */
using System.Collections.Generic;
using System.ComponentModel;
using Albezo.BusinessServices.ResourceScheduling;
using Albezo.CommonServices.Extensions;
using Albezo.WebApi.Models.ResourceScheduling;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandCriteria.QueryProviders
{
    public class DemandQueryProviderArgs
    {
        #region Public Properties

        public DemandCriteriaModel Criteria { get; set; }

        public IDictionary<DemandType, IDemandQuery> DemandQueries { get; set; }

        public ISet<string> Features { get; set; }

        public WorkgroupSettingsModel WorkgroupSettings { get; set; }

        #endregion
    }

    public class DemandQueryProviderFactory : IDemandQueryProviderFactory
    {
        #region Public Methods and Operators

        public IDemandQueryProvider Create(DemandQueryProviderArgs args)
        {
            args.ArgumentIsNotNull("args");
            // Criteria and Features are checked here, although the provider itself reads only
            // DemandQueries and WorkgroupSettings, which its constructor checks.
            args.Criteria.ArgumentIsNotNull("Criteria");
            args.Features.ArgumentIsNotNull("Features");

            return new DemandQueryProvider(args);
        }

        public IDictionary<DemandType, IDemandQuery> Create(DemandQueriesArgs args)
        {
            args.ArgumentIsNotNull("args");
            args.Features.ArgumentIsNotNull("Features");
            args.Criteria.ArgumentIsNotNull("Criteria");

            var queries = new Dictionary<DemandType, IDemandQuery>();
            // A kind listed twice makes Dictionary.Add throw ArgumentException, so each kind may
            // appear only once in the criteria. Every query receives the same args object.
            foreach (var demandTypeCriteria in args.Criteria.DemandTypeCriteria)
            {
                IDemandQuery demandQuery;
                switch (demandTypeCriteria.DemandType)
                {
                    case DemandType.Calendar:
                        demandQuery = new Calendar(args);
                        break;
                    case DemandType.Project:
                        demandQuery = new ProjectedResource(args);
                        break;
                    case DemandType.Opportunity:
                        demandQuery = new OpportunityService(args);
                        break;
                    case DemandType.Task:
                        demandQuery = new TaskAssignment(args);
                        break;
                    case DemandType.ProjectTeam:
                        demandQuery = new ProjectTeam(args);
                        break;
                    case DemandType.Request:
                        demandQuery = new RequestDemand(args);
                        break;
                    // Any kind not mapped above throws InvalidEnumArgumentException, so none is
                    // silently skipped.
                    default:
                        throw new InvalidEnumArgumentException();

                }

                queries.Add(demandTypeCriteria.DemandType, demandQuery);
            }

            return queries;
        }

        #endregion
    }
}
