/*
 * Loads service-scheduler resources as models, each flagged IsValid. GetResources passes the SQL
 * text and resource id through ParseQueryForTempDb, runs the result with Dapper on a connection
 * from the injected provider, and maps each dynamic row to a ServiceSchedulerResourceModel.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Albezo.CommonServices;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.ServiceScheduler;
using Dapper;

namespace Albezo.BusinessServices.Repositories.ServiceScheduler
{
    public class ServiceSchedulerResourcesRepository : IServiceSchedulerResourcesRepository
    {
        /// <summary>
        /// IsValid is 1 only when the resource has feature code TTP, directly or through
        /// vResRoleFeat, and a non-null, non-empty TimeZone. UNION removes duplicate ids, so the
        /// LEFT JOIN keeps one row per resource.
        /// </summary>
        private const string GetResourcesQuery = @"
SELECT  r.ResourceId, 
        r.Name, 
        r.TimeZone, 
        r.WorkStartTime, 
        r.WorkEndTime,
        CASE WHEN t.ResourceId IS NULL OR ISNULL(r.TimeZone, '') = '' THEN CAST(0 AS BIT) ELSE CAST(1 AS BIT) END AS IsValid
FROM [~ServiceSchedulerResources] r WITH (NOLOCK)
LEFT OUTER JOIN (SELECT ResourceId FROM vResRoleFeat WITH (NOLOCK) WHERE FeatureCode = 'TTP'
				 UNION
				 SELECT ResourceId FROM ResourceFeature WITH (NOLOCK) WHERE FeatureCode = 'TTP'
				) t ON t.ResourceId = r.ResourceId
ORDER BY r.Name;
";
        private readonly IConnectionProvider _connectionProvider;

        public ServiceSchedulerResourcesRepository(IConnectionProvider connectionProvider)
        {
            _connectionProvider = connectionProvider ?? throw new ArgumentNullException("connectionProvider");
        }

        public IEnumerable<ServiceSchedulerResourceModel> GetResources(Guid resourceId)
        {
            resourceId.ArgumentIsNotNull("resourceId");

            using (var con = _connectionProvider.GetConnection())
            {
                return con
                    .Query(GetResourcesQuery.ParseQueryForTempDb(resourceId, AlbezoEntity.Resources, true))
                    .Select(x => new ServiceSchedulerResourceModel
                        {
                            ResourceId = x.ResourceId,
                            Name = x.Name,
                            TimeZone = x.TimeZone,
                            WorkStartTime = x.WorkStartTime, 
                            WorkEndTime = x.WorkEndTime, 
                            Attributes = { { "IsValid", (bool)x.IsValid } }
                        })
                    .ToList();
            }
        }
    }
}
