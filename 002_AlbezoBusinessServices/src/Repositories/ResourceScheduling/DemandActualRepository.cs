/*
 * Reads the time booked by resources against project-type demand items and groups it into one
 * DemandActualModel per demand entity. Get runs GetActualQuery through the shared
 * IConnectionProvider, reads the first result set, and groups the rows by EntityId. Each row
 * becomes an EffortDistributionModel, with effort and a day offset, in that entity's list.
 */
using Albezo.CommonServices;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.ResourceScheduling;
using Albezo.WebApi.Models.Task;
using Dapper;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Transactions;

namespace Albezo.BusinessServices.Repositories.ResourceScheduling
{
    /// <summary>
    /// Implementation of the <see cref="Albezo.WebApi.Interfaces.ResourceScheduling.IDemandActualRepository"/>.
    /// </summary>
	public class DemandActualRepository : IDemandActualRepository
	{
        /// <summary>
        /// Supplies the suppressed transaction scope and the connection used by Get; it is set once
        /// in the constructor.
        /// </summary>
        private readonly IConnectionProvider _connectionProvider;

        /// <summary>
        /// Constructs a new <see cref="DemandActualRepository"/>.
        /// </summary>
        /// <param name="connectionProvider">The <see cref="IConnectionProvider"/>.</param>
        public DemandActualRepository(IConnectionProvider connectionProvider)
        {
            // The argument is checked with ArgumentIsNotNull before it is stored.
            connectionProvider.ArgumentIsNotNull(nameof(connectionProvider));

            _connectionProvider = connectionProvider;
        }

        /// <summary>
        /// Retrieves the actual effort distributions of resource demands.
        /// </summary>
        public IEnumerable<DemandActualModel> Get(IExecutionContext executionContext)
        {
            // Unlike the calendar validator, there is no check here for an empty ResourceId.
            executionContext.ArgumentIsNotNull(nameof(executionContext));

            // The scope, the connection and the grid reader are all disposed at the end of the
            // using block, so they must be consumed inside it.
            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
            using (var connection = _connectionProvider.GetConnection())
            using (var queryMulti = connection.QueryMultiple(GetActualQuery.ParseQueryForTempDb(executionContext.ResourceId, AlbezoEntity.ResourceDemand), new { ResourceId = executionContext.ResourceId, Language = executionContext.Language }))
            {
                // ToLookup keeps the groups in the order each key first appears and keeps the row
                // order inside each group, so the SQL ORDER BY sets the order of the models and of
                // their distributions. For example, the rows (A,0,8), (A,1,4), (B,0,2) give model
                // A with offsets 0 and 1, then model B.
                return queryMulti.Read()
                                 .Select(x => new { EntityId = (Guid)x.EntityId, Actual = new EffortDistributionModel
                                                                                                {
                                                                                                    Effort = x.Actual,
                                                                                                    OffsetDate = x.Offset
                                                                                                } })
                                 .ToLookup(x => x.EntityId, x => x.Actual)
                                 .Select(y => new DemandActualModel
                                              {
                                                  EntityId = y.Key,
                                                  ActualDistributions = y.Select(z => z).ToList()
                                              }).ToList();
            }
        }

        #region Queries

        /// <summary>
        /// The settings set the unit and the zero date: with 'D' the day columns are summed,
        /// otherwise the hour columns are summed. In the hours branch a NULL hour value makes the
        /// sum NULL, and such a row fails the &lt;&gt; 0 test. Offset is the number of days from
        /// OffsetDate, so 1 March to 4 March gives 3. The selected time-control code filters rows:
        /// 'A' needs an approval status of 'A', 'S' needs the row to be submitted, 'C' accepts
        /// every row, and any other code or no selected row matches nothing.
        /// </summary>
        private const string GetActualQuery = @"
SET NOCOUNT ON;

DECLARE @PNDUnit [CHAR](1),
        @OffsetDate DATE,
        @TimeControlCode VARCHAR(10);

SELECT TOP 1 @PNDUnit = s.PNDUnit, @OffsetDate = s.OffsetDate
FROM [~RSWSettings] s WITH (NOLOCK);

SELECT TOP 1 @TimeControlCode = Upper(tc.Code)
FROM TimeControl tc WITH (NOLOCK)
WHERE tc.Selected = 0x1;

IF (@PNDUnit = 'D')
BEGIN
	SELECT d.Item_Name_Id AS EntityId, DateDiff(dd, @OffsetDate, t.TimeDate) AS Offset, SUM(ISNULL(t.RegularDay, 0) + ISNULL(t.OvertimeDay, 0)) AS Actual
	FROM [~ResourceDemandItems] d WITH (NOLOCK)
	INNER JOIN Time t WITH (NOLOCK) ON 
        d.TaskId = t.TaskId
        AND d.Resource_Name_Id = t.ResourceId
        AND (ISNULL(t.RegularDay, 0) + ISNULL(t.OvertimeDay, 0)) <> 0
        AND ((@TimeControlCode = 'A' AND UPPER(ISNULL(t.ApprovalStatus, '')) = @TimeControlCode) OR (@TimeControlCode = 'S' AND t.SubmittedForApproval = 0x1) OR (@TimeControlCode = 'C'))
	WHERE d.EntityType = 'PRJ'
    GROUP BY d.Item_Name_Id, DateDiff(dd, @OffsetDate, t.TimeDate)
	ORDER BY EntityId, Offset;
END
ELSE
BEGIN
	SELECT d.Item_Name_Id AS EntityId, DateDiff(dd, @OffsetDate, t.TimeDate) AS Offset, SUM(t.RegularHours + t.OvertimeHours) AS Actual
	FROM [~ResourceDemandItems] d WITH (NOLOCK)
	INNER JOIN Time t WITH (NOLOCK) ON
        d.TaskId = t.TaskId
        AND d.Resource_Name_Id = t.ResourceId
        AND (t.RegularHours + t.OvertimeHours) <> 0
        AND ((@TimeControlCode = 'A' AND UPPER(ISNULL(t.ApprovalStatus, '')) = @TimeControlCode) OR (@TimeControlCode = 'S' AND t.SubmittedForApproval = 0x1) OR (@TimeControlCode = 'C'))
	WHERE d.EntityType = 'PRJ'
    GROUP BY d.Item_Name_Id, DateDiff(dd, @OffsetDate, t.TimeDate)
	ORDER BY EntityId, Offset;
END

SET NOCOUNT OFF;
";
        #endregion Queries
    }
}
