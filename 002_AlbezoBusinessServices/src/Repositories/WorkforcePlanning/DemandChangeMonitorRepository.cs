/*
 * Reads pending demand change rows, works out which criteria owners have affected members, and
 * lets callers delete the rows once handled. GetDemandChangesAsync fixes the highest RowId as an
 * execution marker and returns it with the impacts grouped per criteria. DeleteAsync removes rows
 * up to a marker, so callers pass in the marker from a read. Rows with a RowId above that marker
 * stay for the next read. Both methods run with any ambient transaction suppressed.
 */
using System.Threading.Tasks;
using Albezo.CommonServices.Framework;
using Dapper;
using System;
using System.Linq;
using System.Transactions;

namespace Albezo.BusinessServices.Repositories.WorkforcePlanning
{
    public class DemandChangeMonitorRepository : IDemandChangeMonitorRepository
    {
        private readonly IConnectionProvider _connectionProvider;

        /// <summary>
        /// Returns two result sets: the marker, then one row per criteria and member pair. The
        /// marker is MAX(RowId), or -1 when the table is empty. Bounding the CTE by the marker
        /// keeps the read in line with the later delete. For each resource, MAX of the flags gives
        /// 1 if any of its rows has that type, so one TSA row plus one CAL row gives 1,1. The WHERE
        /// keeps a member only when its criteria enable a change type that the resource actually
        /// has.
        /// </summary>
        private const string Query = @"SET NOCOUNT ON;

DECLARE @ExecutionMarker INT;

SELECT @ExecutionMarker = ISNULL(MAX(RowId),-1)
FROM [WorkforcePlanning].DemandChanges WITH(NOLOCK);

SELECT @ExecutionMarker AS ExecutionMarker;

WITH CTE(ResourcId,
         CommitDemandTaskAssignment,
         CommitDemandCalendar)
     AS (SELECT ResourceId,
                CASE
                    WHEN EntityType = 'TSA'
                    THEN 1
                    ELSE 0
                END CommitDemandTaskAssignment,
                CASE
                    WHEN EntityType = 'CAL'
                    THEN 1
                    ELSE 0
                END CommitDemandCalendar
         FROM [WorkforcePlanning].DemandChanges WITH(NOLOCK)
         WHERE RowId <= @ExecutionMarker),
     impactedResources
     AS (SELECT t.ResourcId, 
                MAX(t.CommitDemandTaskAssignment) CommitDemandTaskAssignment, 
                MAX(t.CommitDemandCalendar) CommitDemandCalendar
         FROM CTE t
         GROUP BY t.ResourcId)
     SELECT c.ResourceManagerId,
            c.CommitDemandCalendar,
            c.CommitDemandTaskAssignment,
            c.OverbookedThreshold,
            c.IncludeSysNonWorkingDays,
            cm.ResourceId,
            cm.DailyCapacity
     FROM impactedResources ir
          INNER JOIN [WorkforcePlanning].FT_GetCriteriaMembers(NULL) cm ON ir.ResourcId = cm.ResourceId
          INNER JOIN [WorkforcePlanning].Criteria c WITH(NOLOCK) ON cm.ResourceManagerId = c.ResourceManagerId
     WHERE(c.CommitDemandTaskAssignment = 0x01
           AND ir.CommitDemandTaskAssignment = c.CommitDemandTaskAssignment)
          OR (c.CommitDemandCalendar = 0x01
              AND ir.CommitDemandCalendar = c.CommitDemandCalendar)
     ORDER BY c.ResourceManagerId;

SET NOCOUNT OFF;";
        public DemandChangeMonitorRepository(IConnectionProvider connectionProvider)
        {
            _connectionProvider = connectionProvider ?? throw new ArgumentNullException(nameof(connectionProvider));
        }

        public async Task<CriteriaImpacts> GetDemandChangesAsync()
        {
            // Suppress keeps these queries out of the caller's transaction, and async flow keeps
            // the scope in effect across the awaits.
            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Enabled))
            {
                using (var connection = _connectionProvider.GetConnection())
                {
                    // The results must be read in the same order as the batch's SELECTs: the
                    // marker first, then the criteria rows.
                    var reader = await connection.QueryMultipleAsync(Query);
                    var executionMarker = await reader.ReadSingleAsync<int>();
                    var data = await reader.ReadAsync();
                    // Rows are grouped by an anonymous key holding all five criteria fields.
                    // Anonymous types compare by value, so rows for the same criteria fall into
                    // one group of members.
                    var impacts = data.ToLookup(x => new
                                  {
                                      ResourceManager = x.ResourceManagerId,
                                      CommitDemandTaskAssignment = x.CommitDemandTaskAssignment,
                                      CommitDemandCalendar = x.CommitDemandCalendar,
                                      OverbookedThreshold = x.OverbookedThreshold,
                                      IncludeSysNonWorkingDays = x.IncludeSysNonWorkingDays
                                  },
                                  x => new CriteriaMember
                                  {
                                    ResourceId = x.ResourceId,
                                    DailyCapacity = x.DailyCapacity
                                  })
                                  .Select(g =>
                                  {
                                      var impact = new CriteriaImpact
                                      {
                                          ResourceManager = g.Key.ResourceManager,
                                          CommitDemandTaskAssignment = g.Key.CommitDemandTaskAssignment,
                                          CommitDemandCalendar = g.Key.CommitDemandCalendar,
                                          OverbookedThreshold = g.Key.OverbookedThreshold,
                                          IncludeSysNonWorkingDays = g.Key.IncludeSysNonWorkingDays
                                      };
                                      impact.ImpactedMembers.AddRange(g);
                                      return impact;
                                  });
                    // ToList runs the lazy Select here, while the connection is still open.
                    return new CriteriaImpacts
                    {
                        DemandChangeExecutionMarker = executionMarker,
                        Impacts = impacts.ToList()
                    };
                }
            }
        }

        /// <summary>
        /// Deletes every change row at or below the given marker, so it should get the marker
        /// returned by GetDemandChangesAsync.
        /// </summary>
        public async System.Threading.Tasks.Task DeleteAsync(int executionMarker)
        {
            var query = @"
                DELETE [WorkforcePlanning].DemandChanges
                WHERE RowId <= @executionMarker;
            ";
            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Enabled))
            {
                using (var connection = _connectionProvider.GetConnection())
                {
                    await connection.ExecuteAsync(query, new { executionMarker });
                }
            }
        }
    }
}
