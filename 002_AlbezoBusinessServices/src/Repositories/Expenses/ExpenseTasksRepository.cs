/*
 * Lists the tasks one resource can charge expenses to, with the fixed fee each task is linked to,
 * if any. The query keeps unlocked tasks that have an unlocked, undeleted assignment to the
 * resource and sit on undeleted projects returned by FT_ExpenseableProjects for that resource.
 * Results are ordered by project and then task name. The left join leaves the AssociatedFixedFee
 * columns null for tasks with no fixed fee.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Albezo.BusinessServices.WebEntities.Expenses;
using Albezo.CommonServices.Framework;
using Dapper;

namespace Albezo.BusinessServices.Repositories.Expenses
{
    /// <summary>
    /// Gets tasks from the DB,
    /// </summary>
    public class ExpenseTasksRepository : IExpenseTasksRepository
    {
        /// <summary>
        /// The query to get information about Expense tasks.
        /// </summary>
        private const string ExpenseTasks = @"
        SELECT  p.ProjectId,
                t.TaskId,
                t.Name 'TaskName',
                t.FixedFeeId 'AssociatedFixedFeeId',
                ffs.Deliverable 'AssociatedFixedFeeDeliverable',
                ffs.BillingDate 'AssociatedFixedFeeDate',
                ffs.BillingAmount 'AssociatedFixedFeeAmount'
        FROM 	Tasks t WITH (NOLOCK)
                INNER JOIN TaskAssignment ta WITH (NOLOCK) ON t.TaskId = ta.TaskId
                    AND ta.ResourceId = @ResourceId
                    AND ta.locked = 0x0
                    AND ta.Deleted = 0x0
                INNER JOIN Project p WITH (NOLOCK) ON p.ProjectId = t.ProjectId
                INNER JOIN dbo.FT_ExpenseableProjects(@ResourceId) ft ON p.ProjectId = ft.ProjectId AND p.Deleted = 0x0
                LEFT OUTER JOIN FixedFeeSchedule ffs WITH (NOLOCK) ON t.FixedFeeId = ffs.FixedFeeID
        WHERE   t.Locked = 0x0
        ORDER BY p.ProjectId, t.Name";

        /// <summary>
        /// Gets the Expense tasks for a particular resource.
        /// </summary>
        /// <param name="resourceId">The resource ID.</param>
        /// <returns>A list of ExpenseTaskDTO objects.</returns>
        public IEnumerable<ExpenseTaskDTO> Get(Guid resourceId)
        {
            var taskList = new List<ExpenseTaskDTO>();
            using (IDbConnection connection = ConnectionFactory.GetConnection())
            {
                var param = new
                {
                    ResourceId = resourceId
                };
                // QueryMultiple runs the single SELECT, and only its first result set is read.
                // Reading is buffered, so every row is in taskList before the reader and
                // connection close.
                using (var gridReader = connection.QueryMultiple(ExpenseTasks, param, commandType: CommandType.Text))
                {
                    gridReader.Read<ExpenseTaskDTO>(buffered: true).ToList().ForEach(x => taskList.Add(x));
                }
            }

            // When no task matches, the result is an empty list, not null.
            return taskList;
        }
    }
}
