/*
 * Builds T-SQL batch text for refreshing resource demand items and for rebuilding the dependency
 * working tables. Create picks one refresh query object per distinct demand type among items that
 * have an EntityId. It returns them with a pre-refresh batch that fills @Temp and a post-refresh
 * batch that updates, deletes and prunes rows joined to @Temp. The post batch uses table variables
 * and variables that only the pre batch declares, so it must run in the same batch after it.
 * CreateDependent returns one self-contained batch: it declares and fills @Tasks, then deletes and
 * reinserts the dependency rows for those tasks.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using Albezo.BusinessServices.WebEntities.ResourceScheduling.ResourceDemand.Queries;
using Albezo.BusinessServices.ResourceScheduling;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.ResourceScheduling;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.ResourceDemand
{
    public class QueryProvidersFactory : IQueryProvidersFactory
    {
        private readonly IList<IRefreshQuery> _demandQueries = new List<IRefreshQuery>();

        private const string DeleteDependencyQuery = @"
            DELETE [~RSWDependency]
            FROM @Tasks tk
            INNER JOIN [~RSWDependency] d
                ON tk.EntityId = d.TaskId;

            DELETE [~RSWDependencyTasks]
            FROM @Tasks tk
            INNER JOIN [~RSWDependencyTasks] d
                ON tk.EntityId = d.TaskId;

            DELETE [~RSWDependencyAssignments]
            FROM @Tasks tk
            INNER JOIN [~RSWDependencyAssignments] d
                ON tk.EntityId = d.TaskId;
            ";

        private const string InsertDependencyQuery = @"
            DECLARE @DependencyGroup TABLE(GroupId UNIQUEIDENTIFIER);
            INSERT INTO @DependencyGroup(GroupId)
            SELECT DISTINCT tr.GroupId
            FROM @Tasks tk
            INNER JOIN Tasks t WITH (NOLOCK) 
                ON tk.EntityId = t.TaskId
                AND t.Deleted = t.Draft
                AND EXISTS
                    (
                        SELECT TOP 1 1 
                        FROM [~ResourceDemandItems] rdi WITH (NOLOCK)
                        INNER JOIN Taskassignment ta WITH (NOLOCK)
                            ON rdi.[Item_Name_Id] = ta.TaskassignmentId AND ta.TaskId = t.TaskId
                    )
            INNER JOIN TaskRelation tr WITH (NOLOCK) ON t.TaskIdentity = tr.TaskIdentity;

            INSERT INTO [~RSWDependency] (PredecessorId, TaskId, [Type], Lag)
            SELECT
                pt.ParentTaskId,
                t.TaskId,
                pt.DependencyType,
                pt.LagTime
            FROM @Tasks tk
            INNER JOIN Tasks t WITH (NOLOCK)
                ON tk.EntityId = t.TaskId
            INNER JOIN ProjectTaskDependencies pt WITH (NOLOCK) 
                ON pt.TaskId = t.TaskId
                AND pt.MoveAffectedTaskDate = 0x01
                AND t.Deleted = t.Draft
            INNER JOIN Tasks t2 WITH (NOLOCK) 
                ON t2.TaskId = pt.ParentTaskId
                AND t2.Deleted = t2.Draft
            CROSS APPLY
            (
                SELECT TaskIdentity
                FROM TaskRelation tr WITH (NOLOCK)
                INNER JOIN @DependencyGroup dg ON tr.GroupId = dg.GroupId
                WHERE tr.TaskIdentity = t.TaskIdentity
            ) tt;

            INSERT INTO [~RSWDependencyTasks] (TaskId, WorkgroupId, PlannedStart, PlannedFinish, Duration)
            SELECT
                t.TaskId,
                e.AssociatedWorkgroup,
                t.PlannedStart,
                t.PlannedFinish,
                t.Duration
            FROM @Tasks tk
            INNER JOIN Tasks t WITH (NOLOCK)
                ON tk.EntityId = t.TaskId
                AND t.Deleted = t.Draft
                AND EXISTS
                    (
                        SELECT TOP 1 1
                        FROM [~RSWDependency] d WITH (NOLOCK)
                        WHERE d.TaskId = t.TaskId
                        UNION ALL
                        SELECT TOP 1 1
                        FROM [~RSWDependency] d WITH (NOLOCK)
                        WHERE d.PredecessorId = t.TaskId
                   )
            INNER JOIN Engagement e WITH (NOLOCK)
                ON t.EngagementId = e.EngagementId;

            DECLARE @NullId UNIQUEIDENTIFIER = '00000000-0000-0000-0000-000000000000';
            DECLARE @PNDUnit CHAR(1) = 'H';
            SELECT @PNDUnit = PNDUnit FROM [~RSWSettings] WITH (NOLOCK);

            INSERT INTO [~RSWDependencyAssignments] (AssignmentId, TaskId, ResourceId, PlannedStart, PlannedFinish, PlannedEffort, Duration)
            SELECT
                ta.TaskAssignmentId,
                ta.TaskId,
                ta.ResourceId,
                ta.PlannedStart,
                ta.PlannedFinish,
                CASE @PNDUnit
                    WHEN 'H' THEN ta.PlannedHours
                    WHEN 'D' THEN ta.PlannedDays
                    ELSE ta.PlannedFTE
                END,
                ta.Duration
            FROM @Tasks tk
            Inner JOIN [~RSWDependencyTasks] dp WITH (NOLOCK)
                ON tk.EntityId = dp.TaskId
            INNER JOIN Tasks t WITH (NOLOCK) ON dp.TaskId = t.Taskid
            INNER JOIN TaskAssignment ta WITH (NOLOCK) 
                ON ta.TaskId = t.TaskId
                AND ta.Deleted = t.Deleted
                AND ISNULL(ta.ResourceId, @NullId) <> @NullId
                AND NOT EXISTS
                   (
                       SELECT TOP 1 1
                       FROM [~ResourceDemandItems] rdi WITH (NOLOCK)
                       WHERE rdi.[Item_Name_Id] = ta.TaskassignmentId
                   );
            ";

        private const string PostRefreshQuery = @"
            UPDATE  [~ResourceDemandItems] 
                SET Resource_Name = ISNULL(r.Name, @UnasResource),
                    Resource_Workgroup_ID = dr.WorkgroupId,
                    Resource_Workgroup = ISNULL(w.Name, @UnasWorkgroup),
                    Resource_PrimaryFunction_Id = ISNULL(r.PrimaryFunctionId, @NullId),
                    Resource_PrimaryFunction = f.Name,
                    Resource_Location_id= ISNULL(CASE WHEN @ShowAssignedResource = 0x00 AND ISNULL(dr.ResourceType, 'N') = 'N'
                                                    THEN rl2.ResourceLocationId
                                                    ELSE rl.ResourceLocationId
                                               END, @NullId),
                    Resource_Location = ISNULL(CASE WHEN @ShowAssignedResource = 0x00 AND ISNULL(dr.ResourceType, 'N') = 'N'
                                                    THEN rl2.Description
                                                    ELSE rl.Description
                                               END, ''),
                    Item_RequestedResource = ISNULL(r2.Name, '')
            FROM    [~ResourceDemandItems] d WITH (NOLOCK)
            INNER JOIN @Temp t ON t.EntityId = d.Item_Name_Id 
            INNER JOIN [Resources]  r WITH (NOLOCK) ON r.ResourceId = d.Resource_Name_Id 
                AND r.Deleted = 0x00
            INNER JOIN ResourceAddress ra WITH (NOLOCK) ON ra.ResourceId = r.ResourceId
            LEFT JOIN ResourceLocation rl WITH (NOLOCK) ON ra.ResourceLocationId= rl.ResourceLocationId AND rl.Deleted =0x0
            LEFT JOIN FunctionDescription f WITH (NOLOCK) ON f.Deleted = 0x00
                AND f.FunctionId = r.PrimaryFunctionId
            INNER JOIN [~DemandResources] dr WITH (NOLOCK) ON dr.ResourceId = d.Resource_Name_Id
            INNER JOIN Workgroup w WITH (NOLOCK) ON w.WorkgroupId = dr.WorkgroupId
            LEFT OUTER JOIN [Resources]  r2 WITH (NOLOCK) ON r2.ResourceId = d.Item_RequestedResource_Id 
                AND r2.Deleted = 0x00
            LEFT JOIN ResourceAddress ra2 WITH (NOLOCK) ON r2.ResourceId = ra2.ResourceId
            LEFT JOIN ResourceLocation rl2 WITH (NOLOCK) ON ra2.ResourceLocationId= rl2.ResourceLocationId AND rl2.Deleted =0x0
            WHERE (d.Resource_Name_Id <> t.ResourceId OR d.Item_RequestedResource_Id <> t.RequestedResourceId);

            DELETE  [~ResourceDemandItems]
            FROM    [~ResourceDemandItems] d
            INNER JOIN @Temp t ON t.EntityId = d.Item_Name_Id
            WHERE   NOT EXISTS(SELECT TOP 1 1 FROM [~DemandResources] ds WITH (NOLOCK) WHERE ds.ResourceId = d.Resource_Name_Id OR ds.ResourceId = d.Item_RequestedResource_Id)
                AND NOT EXISTS(SELECT TOP 1 1 FROM [~AccessibleWorkgroups] aw WITH (NOLOCK) 
			                   INNER JOIN ProjectedResourcesRequest prr WITH (NOLOCK) ON d.Item_ResourceRequestNumber_Id = prr.RequestId  
			                   AND d.Resource_Name_Id = @NullId AND d.Item_RequestedResource_Id = @NullId AND prr.ManagerWorkgroupId IS NOT NULL
			                   AND prr.ManagerWorkgroupId = aw.WorkgroupId);

            DELETE  ResourceSchedulingWorksheetSessionItems
            FROM    ResourceSchedulingWorksheetSessionItems r WITH (NOLOCK) 
            WHERE   r.ResourceId = '{0}'
                AND NOT EXISTS(SELECT TOP 1 1 FROM [~ResourceDemandItems] di WITH (NOLOCK) WHERE di.Item_Name_Id = r.EntityId);";

        private const string PreRefreshQuery = @"
            DECLARE @PNDUnit AS VARCHAR(1);
            DECLARE @ShowAssignedResource BIT;
            DECLARE @NullId UNIQUEIDENTIFIER = '00000000-0000-0000-0000-000000000000';
            DECLARE @ITD BIT = {0};
            DECLARE @Lang VARCHAR(3) = '{1}';
            DECLARE @UnasResource NVARCHAR(255) = '('+ISNULL(REPLACE(dbo.F_GetPageContent('96994', @Lang, @ITD), 'ÿxÿ', dbo.F_GetCaption(@Lang, 'SingularTitle', 'Resource', @ITD)), 'Unassigned Resource')+')';
            DECLARE @UnasWorkgroup NVARCHAR(255) = '('+ISNULL(REPLACE(dbo.F_GetPageContent('96994', @Lang, @ITD), 'ÿxÿ', dbo.F_GetCaption(@Lang, 'SingularTitle', 'Workgroup', @ITD)), 'Unassigned Workgroup>')+')';

            DECLARE @Temp TABLE (EntityId UNIQUEIDENTIFIER, EntityType VARCHAR(5), ResourceId UNIQUEIDENTIFIER, RequestedResourceId UNIQUEIDENTIFIER);

            {2};

            DELETE  [~ResourceDemandDailyDistribution] 
            FROM    [~ResourceDemandDailyDistribution] d WITH (NOLOCK)
            INNER JOIN @Temp t ON d.EntityId = t.EntityId;

            UPDATE  @Temp 
            SET ResourceId = d.Resource_Name_Id,
                RequestedResourceId = d.Item_RequestedResource_Id
            FROM    @Temp t
            INNER JOIN [~ResourceDemandItems] d WITH (NOLOCK) ON d.Item_Name_Id = t.EntityId;

            SELECT  @PNDUnit = PNDUnit,
                    @ShowAssignedResource = ShowAssignedResource
            FROM    [~RSWSettings] WITH (NOLOCK);";

        public ResourceDemandQueries Create(IEnumerable<ResourceDemandModel> entities, IExecutionContext executionContext)
        {
            executionContext.ArgumentIsNotNull("executionContext");
            // Materialized once because the items are enumerated several times below.
            var items = (entities ?? Enumerable.Empty<ResourceDemandModel>()).ToList();

            if (!items.Any())
            {
                return new ResourceDemandQueries();
            }

            const string pivotFormat = "INSERT INTO @Temp (EntityId, EntityType) VALUES {0} ";

            var demandQueries = new List<IRefreshQuery>();

            // Each item's ItemType attribute must parse as a DemandType name or number, or
            // Enum.Parse throws. A parsed value with no case below throws
            // InvalidEnumArgumentException. Distinct keeps one query object per type: five
            // TaskAssignment items and two Calendar items give two queries.
            foreach (var demandType in items.Where(x => x.EntityId.HasValue).Select(x => (DemandType)Enum.Parse(typeof(DemandType), x.Attributes["ItemType"].ToString())).Distinct())
            {
                switch (demandType)
                {
                    case DemandType.Calendar:
                        demandQueries.Add(new Queries.Calendar());
                        break;
                    case DemandType.ProjectedResource:
                        demandQueries.Add(new ProjectedResource());
                        break;
                    case DemandType.OpportunityService:
                        demandQueries.Add(new OpportunityService());
                        break;
                    case DemandType.TaskAssignment:
                        demandQueries.Add(new TaskAssignment());
                        break;
                    case DemandType.ProjectTeam:
                        demandQueries.Add(new ProjectTeam());
                        break;
                    case DemandType.ResourceRequest:
                        demandQueries.Add(new RequestDemand());
                        break;
                    default:
                        throw new InvalidEnumArgumentException();
                }
            }

            // Splits the items that have an EntityId into groups of 1000 by index, so that each
            // INSERT ... VALUES statement stays within SQL Server's 1000-row limit. For example,
            // 2500 such items give groups 0, 1 and 2 holding 1000, 1000 and 500 rows.
            var pivot = items.Where(x => x.EntityId.HasValue).Select((item, index) => new { item, part = index / 1000 })
                         .ToLookup(e => e.part, e => e.item);

            // Each item becomes a tuple such as ('<EntityId>','Calendar'). Every group of up to
            // 1000 tuples becomes one INSERT line, and the lines are joined with newlines into
            // {2}. The ITD flag becomes 0x01 or 0x00 for the BIT variable. The language and item
            // type are quote-escaped, while the Guid EntityId is formatted directly. The context's
            // ResourceId fills {0} of the post batch.
            return new ResourceDemandQueries
            {
                DemandQueries = demandQueries,
                //Contains the insertion of the items in a temp table.
                PreRefreshQuery =
                    string.Format(PreRefreshQuery, executionContext.IsItd ? "0x01" : "0x00",
                                  EscapeSqlLiteral(executionContext.Language), string.Join(Environment.NewLine,
                                  pivot.Select(p => string.Format(pivotFormat, string.Join(",", p.Select(y => string.Format("('{0}','{1}')", y.EntityId, EscapeSqlLiteral(y.Attributes["ItemType"]))))))
                                  )),
                PostRefreshQuery = string.Format(PostRefreshQuery, executionContext.ResourceId.ToString())
            };
        }

        public string CreateDependent(IEnumerable<Guid> entityIds)
        {
            var items = (entityIds ?? Enumerable.Empty<Guid>()).ToList();

            if (!items.Any())
            {
                return string.Empty;
            }

            const string pivotFormat = "INSERT INTO @Tasks (EntityId) VALUES {0} ";

            var pivot = items.Select((id, index) => new { id, part = index / 1000 }).ToLookup(x => x.part, x => x.id);

            return string.Format(PreserveDependencyQuery,
                string.Join(Environment.NewLine, pivot.Select(y => string.Format(pivotFormat, string.Join(",", y.Select(z => string.Format("('{0}')", z)))))))
                + " " + DeleteDependencyQuery + InsertDependencyQuery;
        }

        /// <summary>
        /// Doubles single quotes so the value fits inside a quoted T-SQL literal; for example, it's
        /// becomes it''s. Null stays null, which string.Format renders as empty text.
        /// </summary>
        private static string EscapeSqlLiteral(object value)
        {
            return value == null ? null : value.ToString().Replace("'", "''");
        }

        private const string PreserveDependencyQuery = @"
            DECLARE @Tasks TABLE (EntityId UNIQUEIDENTIFIER);
            {0};
            ";
    }
}
