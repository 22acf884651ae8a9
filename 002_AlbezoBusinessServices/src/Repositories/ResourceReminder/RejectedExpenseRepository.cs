/*
 * Counts, per resource, their own expenses flagged Rejected that are not attached to any expense
 * report. It returns them through PopulateNotificationsAsync as one
 * ResourceReminderNotificationDTO per resource, with the count and the server's current time.
 */
using System;
using System.Linq;
using Dapper;
using System.Collections.Generic;
using System.Threading.Tasks;
using Albezo.CommonServices;
using Albezo.CommonServices.BackgroundJobs;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.BusinessServices.WebEntities;
using Albezo.BusinessServices.WebEntities.ResourceReminder;

using Albezo.CommonServices.Enumerations;
namespace Albezo.BusinessServices.Repositories.ResourceReminder
{
    public class RejectedExpenseRepository : IResourceReminderRepository
    {
        /// <summary>
        /// The ExpenseReportId IS NULL test leaves out rejected expenses that sit on a report, so
        /// only loose expenses are counted here. Resources with no matching expense, or with
        /// notifications turned off, get no row.
        /// </summary>
        private const string Query = @"
SELECT   e.ResourceId,
         Count(1) AS TotalRecords,
         GETDATE() AS DiscoveredOn
FROM     Expense e WITH (NOLOCK)
         INNER JOIN Resources r WITH (NOLOCK)
           ON r.ResourceId = e.ResourceId
              AND r.Deleted = 0x0
              AND r.EnableNotification = 0x1
              AND r.Deleted = 0x0
WHERE    e.Rejected = 0x1
         AND e.ExpenseReportId IS NULL
GROUP BY e.ResourceId
";
        private readonly IConnectionProvider _connectionProvider;

        public RejectedExpenseRepository(IConnectionProvider connectionProvider)
        {
            _connectionProvider = connectionProvider ?? throw new ArgumentNullException(nameof(connectionProvider));
        }

        public async Task<IEnumerable<ResourceReminderNotificationDTO>> PopulateNotificationsAsync()
        {
            using (var connection = _connectionProvider.GetConnection())
            {
                return (await connection.QueryAsync<ResourceReminderNotificationDTO>(Query).ConfigureAwait(false)).ToList();
            }
        }
    }
}
