/*
 * Reads which resources need their demand recalculated after criteria changes, and tidies up state
 * for resources that are no longer monitored, using Dapper over connections from
 * IConnectionProvider. GetCriteriaImpactsAsync runs one batch that first captures a high-water
 * mark of the CriteriaImpacts table and then returns impacted resources grouped per resource
 * manager and settings. After processing, a caller can pass that mark to DeleteAsync so only
 * impact rows seen up to that point are removed. RemoveUnmonitoredResourcesAsync stands alone and
 * can run in any order.
 */
using Albezo.CommonServices.Framework;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using System.Transactions;
using Dapper;

namespace Albezo.BusinessServices.Repositories.WorkforcePlanning
{
    /// <summary>
    /// Result of GetCriteriaImpactsAsync: the execution marker read at the start of the batch plus
    /// the grouped impacts.
    /// </summary>
    public class CriteriaImpacts
    {
        public int DemandChangeExecutionMarker { get; set; }

        /// <summary>
        /// Highest CriteriaImpacts RowId when the batch started, or -1 if the table was empty;
        /// intended as the argument to DeleteAsync.
        /// </summary>
        public int CriteriaImpactExecutionMarker { get; set; }

        /// <summary>
        /// One entry per distinct combination of resource manager and criteria settings found in
        /// the result rows.
        /// </summary>
        public List<CriteriaImpact> Impacts { get; set; }
    }

    /// <summary>
    /// Settings taken from a resource manager's Criteria row, together with the members whose
    /// demand the query found impacted.
    /// </summary>
    public class CriteriaImpact
    {
        public bool CommitDemandCalendar { get; set; }

        public bool CommitDemandTaskAssignment { get; set; }

        public decimal OverbookedThreshold { get; set; }

        public bool IncludeSysNonWorkingDays { get; set; }

        public Guid ResourceManager { get; set; }

        /// <summary>
        /// Getter-only and created empty, so GetCriteriaImpactsAsync fills it with AddRange instead
        /// of assigning a list.
        /// </summary>
        public List<CriteriaMember> ImpactedMembers { get; } = new List<CriteriaMember>();
    }


    /// <summary>
    /// Each method opens its own connection and suppresses any ambient transaction, so each call
    /// commits on its own.
    /// </summary>
    public class CriteriaImpactMonitorRepository : ICriteriaImpactMonitorRepository
    {
        /// <summary>
        /// Batch returning two result sets: the marker, then impacted rows. A resource counts if it
        /// has no InitializedResources row for its manager, or if an impact row touches it at
        /// resource (RES), project (PRJ), global workgroup (GWG) or workgroup (WKG) level. WKG also
        /// reaches child workgroups when IncludeChildren is set and SUBTYPE is NonWorkingDays. Any
        /// SYS row pulls in every criteria member. Only managers whose Criteria commit to calendar
        /// or task assignment are kept, and UNION drops duplicate rows.
        /// </summary>
        private const string Query = @"
DECLARE  @ExecutionMarker INT;

SELECT @ExecutionMarker = ISNULL(MAX(RowId),-1)
FROM   [WorkforcePlanning].[CriteriaImpacts] WITH (NOLOCK);

IF OBJECT_ID('tempdb..#CriteriaImpacts') IS NOT NULL
DROP TABLE #CriteriaImpacts;
SELECT *
INTO   #CriteriaImpacts
FROM   [WorkforcePlanning].FT_GetConfigurationImpacts();
IF OBJECT_ID('tempdb..#CriteriaMembers') IS NOT NULL
DROP TABLE #CriteriaMembers;
SELECT *
INTO   #CriteriaMembers
FROM   [WorkforcePlanning].FT_GetCriteriaMembers(NULL);

SELECT @ExecutionMarker AS ExecutionMarker;

WITH CTE(ResourcId)
     AS (--Resource level
        SELECT cm.ResourceId
         FROM   [dbo].ResourcePayroll rp WITH (NOLOCK)
                INNER JOIN #CriteriaImpacts ci WITH (NOLOCK)
                  ON ci.LEVEL = 'RES'
                     AND ci.LevelId = rp.ResourceId
                INNER JOIN #CriteriaMembers cm WITH (NOLOCK)
                  ON cm.ResourceId = rp.ResourceId
         UNION ALL
         --Project levle
         SELECT cm.ResourceId
         FROM   [dbo].TaskAssignment ta WITH (NOLOCK)
                INNER JOIN #CriteriaImpacts ci WITH (NOLOCK)
                  ON ci.Level = 'PRJ'
                     AND ci.LevelId = ta.ProjectId
                INNER JOIN #CriteriaMembers cm WITH (NOLOCK)
                  ON cm.ResourceId = ta.ResourceId
         UNION ALL
         
         --System level changes - include all required resources
         SELECT cm.ResourceId
         FROM   #CriteriaMembers cm WITH (NOLOCK)
         WHERE  EXISTS (SELECT TOP 1 1
                        FROM   #CriteriaImpacts WITH (NOLOCK)
                        WHERE  [Level] = 'SYS')
         UNION ALL
         --Global Workgroup change
         SELECT cm.ResourceId
         FROM   #CriteriaMembers cm WITH (NOLOCK)
                INNER JOIN [dbo].WorkgroupMember wm WITH (NOLOCK)
                  ON wm.ResourceId = cm.ResourceId
                     AND wm.Historical = 0x0
                INNER JOIN [dbo].Workgroup w WITH (NOLOCK)
                  ON w.WorkgroupId = wm.WorkgroupId
                     AND w.Deleted = 0x0
                INNER JOIN #CriteriaImpacts ci WITH (NOLOCK)
                  ON ci.LevelId = w.GlobalWorkgroupId
                     AND ci.[Level] = 'GWG'
         UNION ALL
         --Workgroup change
         SELECT cm.ResourceId
         FROM   #CriteriaMembers cm WITH (NOLOCK)
                INNER JOIN [dbo].WorkgroupMember wm WITH (NOLOCK)
                  ON wm.ResourceId = cm.ResourceId
                     AND wm.Historical = 0x0
                INNER JOIN [dbo].Workgroup w WITH (NOLOCK)
                  ON w.WorkgroupId = wm.WorkgroupId
                     AND w.Deleted = 0x0
                INNER JOIN (SELECT ci.LevelId WorkgroupId
                            FROM   #CriteriaImpacts ci WITH (NOLOCK)
                            WHERE  [Level] = 'WKG'
                            UNION 
                            SELECT wr.ChildWorkgroupID
                            FROM   #CriteriaImpacts wsc WITH (NOLOCK)
                                   INNER JOIN [dbo].Workgroup w WITH (NOLOCK)
                                     ON w.WorkgroupId = wsc.LevelId
                                        AND wsc.IncludeChildren IS NOT NULL
                                   INNER JOIN [dbo].WorkgroupRelation wr WITH (NOLOCK)
                                     ON wr.ParentWorkgroupID = w.WorkgroupId
                            WHERE  [Level] = 'WKG'
                                   AND wsc.SUBTYPE = 'NonWorkingDays') tt
                  ON tt.WorkgroupId = w.WorkgroupId),
     criteriaImpactedResources
     AS (SELECT   t.ResourcId
         FROM     CTE t
         GROUP BY t.ResourcId),
     nonInitializedResources
     AS (SELECT cm.ResourceManagerId,
                cm.ResourceId
         FROM   #CriteriaMembers cm WITH (NOLOCK)
                LEFT OUTER JOIN [WorkforcePlanning].InitializedResources ir WITH (NOLOCK)
                  ON ir.ResourceManagerId = cm.ResourceManagerId
                     AND ir.ResourceId = cm.ResourceId
         WHERE  ir.ResourceId IS NULL),
     impactedResources
     AS (SELECT c.ResourceManagerId,
                c.CommitDemandCalendar,
                c.CommitDemandTaskAssignment,
                c.OverbookedThreshold,
                c.IncludeSysNonWorkingDays,
                cm.ResourceId,
                cm.DailyCapacity
         FROM   nonInitializedResources nir WITH (NOLOCK)
                INNER JOIN #CriteriaMembers cm
                  ON nir.ResourceManagerId = cm.ResourceManagerId
                     AND nir.ResourceId = cm.ResourceId
                INNER JOIN [WorkforcePlanning].Criteria c WITH (NOLOCK)
                  ON cm.ResourceManagerId = c.ResourceManagerId
         WHERE  (c.CommitDemandTaskAssignment = 0x01
                  OR c.CommitDemandCalendar = 0x01)
         UNION 
         SELECT c.ResourceManagerId,
                c.CommitDemandCalendar,
                c.CommitDemandTaskAssignment,
                c.OverbookedThreshold,
                c.IncludeSysNonWorkingDays,
                cm.ResourceId,
                cm.DailyCapacity
         FROM   criteriaImpactedResources ir WITH (NOLOCK)
                INNER JOIN #CriteriaMembers cm
                  ON ir.ResourcId = cm.ResourceId
                INNER JOIN [WorkforcePlanning].Criteria c WITH (NOLOCK)
                  ON cm.ResourceManagerId = c.ResourceManagerId
         WHERE  (c.CommitDemandTaskAssignment = 0x01
                  OR c.CommitDemandCalendar = 0x01))
SELECT   ResourceManagerId,
         CommitDemandCalendar,
         CommitDemandTaskAssignment,
         OverbookedThreshold,
         IncludeSysNonWorkingDays,
         ResourceId,
         DailyCapacity
FROM     impactedResources ir WITH (NOLOCK)
ORDER BY ResourceManagerId;

SET NOCOUNT  OFF;
";

        /// <summary>
        /// Deletes InitializedResources and UtilizationExceptions rows whose manager and resource
        /// pair no longer appears among current criteria members, using a left join that keeps only
        /// unmatched rows.
        /// </summary>
        private const string RemoveUnmonitoredResourcesQuery = @"
SET NOCOUNT  ON;
IF OBJECT_ID('tempdb..#CriteriaMembers') IS NOT NULL
DROP TABLE #CriteriaMembers;
SELECT *
INTO   #CriteriaMembers
FROM   [WorkforcePlanning].FT_GetCriteriaMembers(NULL);

DELETE ir
FROM   [WorkforcePlanning].InitializedResources ir WITH (NOLOCK)
       LEFT OUTER JOIN #CriteriaMembers cm WITH (NOLOCK)
         ON cm.ResourceManagerId = ir.ResourceManagerId
            AND ir.ResourceId = cm.ResourceId
WHERE  cm.Resourceid IS NULL;
       
DELETE ue
FROM   [WorkforcePlanning].UtilizationExceptions ue WITH (NOLOCK)
       LEFT OUTER JOIN #CriteriaMembers cm WITH (NOLOCK)
         ON cm.ResourceManagerId = ue.ResourceManagerId
            AND ue.ResourceId = cm.ResourceId
WHERE  cm.Resourceid IS NULL;

SET NOCOUNT  OFF;
            ";
        /// <summary>
        /// Supplies both the transaction scope and the connection for every query.
        /// </summary>
        private readonly IConnectionProvider _connectionProvider;

        /// <summary>
        /// Initializes a new instance of the <see cref="CriteriaImpactMonitorRepository" /> class.
        /// </summary>
        /// <param name="connectionProvider">The connection provider.</param>
        /// <exception cref="System.ArgumentNullException">connectionProvider</exception>
        public CriteriaImpactMonitorRepository(IConnectionProvider connectionProvider)
        {
            // Fails at construction instead of on the first query when no provider is given.
            _connectionProvider = connectionProvider ?? throw new ArgumentNullException(nameof(connectionProvider));
        }

        /// <summary>
        /// Deletes the asynchronous.
        /// </summary>
        /// <param name="executionMarker">The execution marker.</param>
        /// <returns></returns>
        public async System.Threading.Tasks.Task DeleteAsync(int executionMarker)
        {
            // The marker is an int, so interpolating it yields only a number. Deleting RowId up to
            // the marker leaves impact rows added after GetCriteriaImpactsAsync read it for the
            // next run.
            var query = $@"
                DELETE [WorkforcePlanning].[CriteriaImpacts]
                WHERE RowId <= {executionMarker};
            ";

            // Suppress keeps the delete out of any caller transaction; async flow lets the scope
            // follow the awaited call.
            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Enabled))
            using (var connection = _connectionProvider.GetConnection())
                await connection.ExecuteAsync(query);
        }

        /// <summary>
        /// Gets the criteria impact summarys asynchronous.
        /// </summary>
        /// <returns></returns>
        public async Task<CriteriaImpacts> GetCriteriaImpactsAsync()
        {
            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Enabled))
            using (var connection = _connectionProvider.GetConnection())
            {
                // Result sets must be read in the order the batch emits them: marker first,
                // impacted rows second.
                var dapperResult = await connection.QueryMultipleAsync(Query);
                // The marker SELECT always yields exactly one row, since ISNULL turns an empty
                // table into -1.
                var executionMarker = await dapperResult.ReadSingleAsync<int>();
                // Rows come back as dynamic objects, so the property names used below are bound at
                // runtime to the query's column aliases; a renamed column fails only when read.
                var impactedMemebers = await dapperResult.ReadAsync();
             
                // Rows are grouped by manager plus the four settings, using the value equality of
                // anonymous types. For example, rows (M, R1) and (M, R2) with identical settings
                // yield one CriteriaImpact for M with members R1 and R2. The result set is ordered
                // by manager, but grouping does not depend on that order.
                var criteriaImpacts = new CriteriaImpacts
                {
                    CriteriaImpactExecutionMarker = executionMarker,
                    Impacts =  impactedMemebers.ToLookup(x => new { x.ResourceManagerId, x.CommitDemandTaskAssignment, x.CommitDemandCalendar, x.OverbookedThreshold, x.IncludeSysNonWorkingDays }, 
                        x => new CriteriaMember { ResourceId = x.ResourceId, DailyCapacity = x.DailyCapacity })
                        .Select(x =>
                    {
                        // Copies the group key onto the impact; the key fields are typed
                        // dynamically and converted on assignment.
                        var impact = new CriteriaImpact
                        {
                            ResourceManager = x.Key.ResourceManagerId,
                            CommitDemandTaskAssignment = x.Key.CommitDemandTaskAssignment,
                            CommitDemandCalendar = x.Key.CommitDemandCalendar,
                            OverbookedThreshold = x.Key.OverbookedThreshold,
                            IncludeSysNonWorkingDays = x.Key.IncludeSysNonWorkingDays,
                        };
                        // The lookup group enumerates the CriteriaMember values built for that
                        // key, in the order their rows arrived.
                        impact.ImpactedMembers.AddRange(x);
                        return impact;
                    }).ToList()
                };
                return criteriaImpacts;
            }
        }

        /// <summary>
        /// Removes the unmonitored resources asynchronous.
        /// </summary>
        /// <returns></returns>
        public async System.Threading.Tasks.Task RemoveUnmonitoredResourcesAsync()
        {
         
            // Runs outside any ambient transaction, so both deletes apply regardless of the
            // caller's transaction outcome.
            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Enabled))
            using (var connection = _connectionProvider.GetConnection())
            {
                // The batch sets NOCOUNT ON, so per-statement row counts are not sent back during
                // the deletes.
                await connection.ExecuteAsync(RemoveUnmonitoredResourcesQuery);
            }
        }
    }
}
