/*
 * Reads task dependency data for a resource from temp-db tables and refreshes those tables. Get
 * runs one batch that returns two result sets. The first becomes a dictionary of task dependencies
 * keyed by task id, and the rows of the second are attached to their tasks as assignments.
 * RefreshTempDbData gets a query for the given entity ids from the query providers factory and
 * executes it outside any ambient transaction. Both methods rewrite their SQL with
 * ParseQueryForTempDb for a resource id before running it.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Transactions;
using Albezo.CommonServices;
using Albezo.BusinessServices.WebEntities.ResourceScheduling.ResourceDemand;
using Albezo.BusinessServices.WebEntities.TaskDependency;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Dapper;
using Microsoft.Practices.EnterpriseLibrary.Common.Utility;

namespace Albezo.BusinessServices.Repositories.TaskDependency
{
    public class DependencyTasksRepository : IDependencyTasksRepository
    {
        private readonly IConnectionProvider _connectionProvider;

        private readonly IQueryProvidersFactory _queryProvidersFactory;

        public DependencyTasksRepository(IConnectionProvider connectionProvider,
            IQueryProvidersFactory queryProvidersFactory)
        {
            // Null dependencies are rejected here, so later calls can use the fields without
            // checks.
            connectionProvider.ArgumentIsNotNull(nameof(connectionProvider));
            queryProvidersFactory.ArgumentIsNotNull(nameof(queryProvidersFactory));

            _connectionProvider = connectionProvider;
            _queryProvidersFactory = queryProvidersFactory;
        }

        public IDictionary<Guid, WebEntities.TaskDependency.TaskDependency>
            Get(DependenciesFilterDto filter)
        {
            // The grid reader has to be consumed inside these using blocks, before the connection
            // is disposed. Any association other than DemandTasks makes GetDependenciesSQL throw
            // before a query runs.
            using (IDbConnection connection = _connectionProvider.GetConnection())
            using (SqlMapper.GridReader multi = connection.QueryMultiple(GetDependenciesSQL(filter)))
            {
                return CreateTaskDependency(filter, multi);
            }
        }

        public void RefreshTempDbData(
            Guid resourceId,
            IEnumerable<Guid> entityIds)
        {
            // A null entityIds fails fast here.
            entityIds.ArgumentIsNotNull(nameof(entityIds));

            string dependencyTasksQuery =
                _queryProvidersFactory.CreateDependent(entityIds);

            // A null or empty query means there is nothing to refresh, so the method returns
            // without opening a connection.
            if (string.IsNullOrEmpty(dependencyTasksQuery))
            {
                return;
            }

            // The Suppress scope keeps this write out of any transaction the caller has open, and
            // the async flow option suppresses flowing that scope as well.
            using (_connectionProvider.CreateTransactionScope(
                TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
            using (IDbConnection connection = _connectionProvider.GetConnection())
            {
                string query = dependencyTasksQuery.ParseQueryForTempDb(resourceId,
                    AlbezoEntity.Resource, true);
                connection.Execute(query);
            }
        }

        /// <summary>
        /// Task rows come first and assignment rows second, which is the order CreateTaskDependency
        /// reads them. Joining Tasks keeps only rows for tasks that exist there. LoadingMethodId
        /// depends on whether a live fiscal period covers OffsetDate for the project's billing
        /// office. With no covering period, loading method 0 or 3 becomes 3 and any other becomes
        /// 4. With a covering period the stored value is kept: stored 0 with no period gives 3, and
        /// stored 1 with a period gives 1.
        /// </summary>
        private const string GetDemandQuery = @"
DECLARE @CurrentDate DATE=
(
    SELECT [OffsetDate]
    FROM [~RSWSettings] WITH (NOLOCK)
);

SELECT rs.TaskId,
       rs.WorkgroupId,
       rs.PlannedStart,
       rs.PlannedFinish,
       rs.Duration,
       rs.Changed
FROM [~RSWDependencyTasks] rs WITH (NOLOCK)
INNER JOIN Tasks t WITH (NOLOCK) ON rs.Taskid = t.Taskid;

SELECT rs.TaskId,
       rs.AssignmentId,
       rs.ResourceId,
       rs.PlannedStart,
       rs.PlannedFinish,
       rs.PlannedEffort,
       rs.Duration,
       rs.Changed,
       CAST( CASE
           WHEN fp.StartDate IS NULL
           THEN CASE
                    WHEN ta.LoadingMethod IN(0, 3)
                    THEN 3
                    ELSE 4
                END
           ELSE ta.LoadingMethod
       END  as TINYINT) LoadingMethodId,
       fp.StartDate CurrentFPDate
FROM [~RSWDependencyAssignments] rs WITH (NOLOCK)
     INNER JOIN TaskAssignment ta WITH (NOLOCK) ON ta.TaskassignmentId = rs.AssignmentId
     LEFT JOIN ProjectFiscalOffice po WITH (NOLOCK) ON ta.ProjectId = po.ProjectId
     LEFT JOIN FiscalPeriod fp WITH (NOLOCK) ON po.FPBillingOfficeId = fp.BillingOfficeId
                                                AND fp.Deleted = 0x0
                                                AND @CurrentDate BETWEEN fp.StartDate AND fp.EndDate;
";

        /// <summary>
        /// DemandTasks is the only supported association.
        /// </summary>
        private string GetDependenciesSQL(DependenciesFilterDto filter)
        {
            if (filter.DependenciesAssociation == DependenciesAssociation.DemandTasks)
            {
                return GetDemandQuery.ParseQueryForTempDb(filter.ResourceId,
                    AlbezoEntity.Resource, true);
            }

            throw new ArgumentOutOfRangeException();
        }
        
        private static IDictionary<Guid, WebEntities.TaskDependency.TaskDependency> CreateTaskDependency(
            DependenciesFilterDto filter, SqlMapper.GridReader multi)
        {
            // ToDictionary throws if the first result set repeats a TaskId. IsDirty is true only
            // for DemandTasks rows whose Changed flag is set.
            IDictionary<Guid, WebEntities.TaskDependency.TaskDependency> tasksDependencies = multi.Read(true)
                .ToDictionary(
                    x =>
                        (Guid)x.TaskId,
                    x => new WebEntities.TaskDependency.TaskDependency
                    {
                        PlannedStart = x.PlannedStart,
                        PlannedFinish = x.PlannedFinish,
                        WorkgroupId = x.WorkgroupId,
                        Duration = x.Duration,
                        IsDirty = filter.DependenciesAssociation ==
                                  DependenciesAssociation.DemandTasks && x.Changed,
                    });

            // With no tasks there is nothing to attach assignments to, so the second result set is
            // left unread.
            if (tasksDependencies.Any())
            {
                multi.Read(true)
                    .ForEach(x =>
                    {
                        // Assignment rows whose TaskId has no matching task row are silently
                        // dropped.
                        if (tasksDependencies.TryGetValue(x.TaskId, out WebEntities.TaskDependency.TaskDependency demandDependency))
                        {
                            demandDependency.Assignments.Add(new AssignmentDependency
                            {
                                AssignmentId = x.AssignmentId,
                                ResourceId = x.ResourceId,
                                PlannedStart = x.PlannedStart,
                                PlannedFinish = x.PlannedFinish,
                                PlannedEffort = x.PlannedEffort,
                                Duration = x.Duration,
                                IsDirty = filter.DependenciesAssociation ==
                                          DependenciesAssociation.DemandTasks && x.Changed,
                                LoadingMethodId = x.LoadingMethodId,
                                CurrentFPDate = x.CurrentFPDate,
                            });
                        }
                    });
            }
            
            // The dictionary is empty, not null, when no task rows come back.
            return tasksDependencies;
        }
    }
}
