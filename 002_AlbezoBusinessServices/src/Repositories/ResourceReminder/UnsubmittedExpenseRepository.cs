/*
 * Counts, for each resource with notifications enabled and not deleted, the expenses that are
 * editable, not submitted for approval and not attached to an expense report. It returns one row
 * per resource with the count and the server's current time.
 */
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.BusinessServices.WebEntities.ResourceReminder;
using Dapper;
using Albezo.CommonServices.Framework;
using System;

namespace Albezo.BusinessServices.Repositories.ResourceReminder
{
    public class UnsubmittedExpenseRepository : IResourceReminderRepository
    {
        private readonly IConnectionProvider _connectionProvider;

        public UnsubmittedExpenseRepository(IConnectionProvider connectionProvider)
        {
            _connectionProvider = connectionProvider ?? throw new ArgumentNullException(nameof(connectionProvider));
        }

        
        public async Task<IEnumerable<ResourceReminderNotificationDTO>> PopulateNotificationsAsync()
        {
            using (var connection = _connectionProvider.GetConnection())
            {
                // The query runs on a connection of its own, and the list is complete before that
                // connection is disposed.
                return (await connection.QueryAsync<ResourceReminderNotificationDTO>(Query).ConfigureAwait(false)).ToList();
            }
        }



        /// <summary>
        /// The inner join on ExpenseType means an expense whose ExpenseType matches no
        /// ExpenseTypeId is not counted. A resource with no qualifying expense gets no row.
        /// </summary>
        const string Query = @"
SELECT   e.ResourceId,
         Count(1) AS TotalRecords,
         GETDATE() AS DiscoveredOn
FROM     Expense e WITH (NOLOCK)
         INNER JOIN ExpenseType et WITH (NOLOCK)
           ON e.ExpenseType = et.ExpenseTypeId
         INNER JOIN Resources r WITH (NOLOCK)
           ON r.ResourceId = e.ResourceId
              AND r.EnableNotification = 0x1
              AND r.Deleted = 0x0
WHERE    e.SubmittedForApproval = 0x0
         AND e.ExpenseReportId IS NULL
         AND e.Editable = 0x1
GROUP BY e.ResourceId
";
        
     }
}
