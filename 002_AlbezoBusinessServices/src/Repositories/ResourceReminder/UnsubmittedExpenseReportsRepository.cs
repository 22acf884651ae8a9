/*
 * Finds resources with expenses in expense reports whose status is 'D' and returns one reminder
 * row per resource. Only resources with notifications enabled and not deleted are included. It is
 * one IResourceReminderRepository, built around a single fixed query run on a connection from the
 * injected provider.
 */
namespace Albezo.BusinessServices.Repositories.ResourceReminder
{
    using System.Threading.Tasks;
    using Albezo.BusinessServices.WebEntities.ResourceReminder;
    using Dapper;

    using System;
    using System.Collections.Generic;
    using System.Linq;
    using Albezo.CommonServices.Framework;

    public class UnsubmittedExpenseReportsRepository : IResourceReminderRepository
    {
        private readonly IConnectionProvider _connectionProvider;
        /// <summary>
        /// TotalRecords counts expense rows, not reports, because the count runs after joining
        /// Expense to ExpenseReport. Two reports with three expenses in total give 3. Reports
        /// marked deleted are excluded. NOLOCK lets the reads see uncommitted data. DiscoveredOn is
        /// the database server's current time.
        /// </summary>
        private const string Query = @"
SELECT   er.ResourceId,
         Count(1) AS TotalRecords,
         GETDATE() AS DiscoveredOn
FROM     Expense e WITH (NOLOCK)
         INNER JOIN ExpenseReport er WITH (NOLOCK)
           ON e.ExpenseReportId = er.ExpenseReportId
         INNER JOIN Resources r WITH (NOLOCK)
           ON r.ResourceId = er.ResourceId
              AND r.EnableNotification = 0x1
              AND r.Deleted = 0x0
WHERE    er.Deleted = 0x0
         AND er.ExpenseReportStatusId = 'D'
GROUP BY er.ResourceId
";
        public UnsubmittedExpenseReportsRepository(IConnectionProvider connectionProvider)
        {
            // The provider is required, and a null argument throws at construction.
            _connectionProvider = connectionProvider ?? throw new ArgumentNullException(nameof(connectionProvider));
        }

        public async Task<IEnumerable<ResourceReminderNotificationDTO>> PopulateNotificationsAsync()
        {
            using (var connection = _connectionProvider.GetConnection())
            {
                // Opens a connection for each call and disposes it on return. The results are
                // first copied into a list.
                return (await connection.QueryAsync<ResourceReminderNotificationDTO>(Query).ConfigureAwait(false)).ToList();
            }
        }
    }
}
