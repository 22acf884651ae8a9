/*
 * Lists the leaf tasks a resource can schedule for one customer, read through Dapper. The
 * constructor stores a connection provider, and GetTasks opens a connection per call. GetTasks
 * passes the SQL text through ParseQueryForTempDb, binds the resource and customer ids, and maps
 * each dynamic row to a model. In that model the parent project's id and name are carried as
 * attributes.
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
    public class ServiceSchedulerTasksRepository : IServiceSchedulerTasksRepository
    {
        /// <summary>
        /// The UNION collects projects reachable four ways: direct management, workgroup
        /// co-management, and billing-office co-management by resource or by workgroup. UNION
        /// removes duplicates, so a project reached twice yields its tasks once.
        /// </summary>
        private const string GetTasksQuery = @"
SELECT  t.TaskId, 
		t.Name, 
		p.ProjectId ParentId, 
		p.FullName ParentName
FROM (SELECT ProjectId 
      FROM ManageMember WITH (NOLOCK) 
	  WHERE ResourceId = @ResourceId
	  UNION 
	  SELECT com.ProjectId
	  FROM ProjectComanageMember com WITH (NOLOCK) 
	  INNER JOIN WorkgroupMember wm WITH (NOLOCK) ON wm.WorkgroupId = com.WorkgroupId 
		AND com.ResourceId = @ResourceId 
		AND wm.ResourceId = @ResourceId 
		AND wm.Historical = 0x00
	  UNION 
	  SELECT p.ProjectId
	  FROM Project p WITH (NOLOCK) 
	  INNER JOIN Engagement e WITH (NOLOCK) ON e.EngagementId = p.EngagementId
	  INNER JOIN BOCoManageRes bo WITH (NOLOCK) ON bo.BillingOfficeId = e.BillingOfficeId
	  INNER JOIN WorkgroupMember wm WITH (NOLOCK) ON wm.ResourceId = bo.ResourceId 
		AND wm.ResourceId = @ResourceId 
		AND wm.Historical = 0x00
	  UNION 
	  SELECT p.ProjectId
	  FROM Project p WITH (NOLOCK) 
	  INNER JOIN Engagement e WITH (NOLOCK) ON e.EngagementId = p.EngagementId
	  INNER JOIN BOCoManageWkgrp bow WITH (NOLOCK) ON bow.BillingOfficeId = e.BillingOfficeId
	  INNER JOIN WorkgroupMember wm WITH (NOLOCK) ON wm.WorkgroupId = bow.WorkgroupId 
		AND wm.ResourceId = @ResourceId 
		AND wm.Historical = 0x00
     ) a 
INNER JOIN Project p WITH (NOLOCK) ON p.ProjectId = a.ProjectId
INNER JOIN Tasks t WITH (NOLOCK) ON t.ProjectId = a.ProjectId
WHERE	p.CustomerId = @CustomerId
	AND	p.ServiceSchedulerEnabled = 0x01
	AND	p.ProjectStatus = 'A'
	AND	p.Deleted = 0x00
	AND t.OpenTask = 0x00
	AND t.Completed = 0x00
	AND	t.Draft = 0x00
	AND	t.Deleted = 0x00
    AND t.Milestone =0x00  
	AND NOT EXISTS(SELECT TOP 1 1 FROM Tasks smt WITH (NOLOCK) 
				   WHERE smt.ProjectId = t.ProjectId 
					 AND smt.Deleted = 0x00
					 AND t.WBS + N'.' = LEFT(smt.WBS, LEN(t.WBS) + 1) 
                  )
ORDER BY t.Name;
";

        private readonly IConnectionProvider _connectionProvider;

        public ServiceSchedulerTasksRepository(IConnectionProvider connectionProvider)
        {
            // A null provider fails here rather than on the first query.
            _connectionProvider = connectionProvider ?? throw new ArgumentNullException(nameof(connectionProvider));
        }

        public IEnumerable<ServiceSchedulerTaskModel> GetTasks(Guid resourceId, Guid customerId)
        {
            resourceId.ArgumentIsNotNull(nameof(resourceId));
            customerId.ArgumentIsNotNull(nameof(customerId));

            using (IDbConnection connection = _connectionProvider.GetConnection())
            {
                var param = new { ResourceId = resourceId, CustomerId = customerId };
                var result = connection.Query(
                    GetTasksQuery.ParseQueryForTempDb(resourceId, AlbezoEntity.Tasks, true),
                    param).Select(x => new ServiceSchedulerTaskModel
                    {
                        TaskId = x.TaskId,
                        Name = x.Name,
                        Attributes =
                        {
                            { "ParentId", x.ParentId },
                            { "ParentName", x.ParentName }
                        }
                    });

                // ToList runs the projection inside the using block, so callers get a finished
                // list, not a deferred sequence.
                return result.ToList();
            }
        }
    }
}
