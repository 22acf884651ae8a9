/*
 * Counts, for each resource that has notifications enabled and is not deleted, its non-deleted
 * expense reports with status 'A', giving one reminder row per resource.
 * PopulateNotificationsAsync runs the fixed query on a fresh connection and returns the rows as a
 * list.
 */
namespace Albezo.BusinessServices.Repositories.ResourceReminder
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading.Tasks;
    using Albezo.BusinessServices.WebEntities.ResourceReminder;
    using Albezo.CommonServices.Framework;
    using Dapper;

    /// <summary>
    /// Represents a approved expense report repository.
    /// </summary>
    public class ApprovedExpenseReportRepository : IResourceReminderRepository
    {
        private readonly IConnectionProvider _connectionProvider;

        /// <summary>
        /// The inner join drops resources that are deleted or have notifications off, and GROUP BY
        /// yields one row per resource. For example, a resource with three matching reports gets
        /// TotalRecords 3, and a resource with none gets no row. DiscoveredOn is the database
        /// server's clock when the query runs.
        /// </summary>
        private const string Query = @"
SELECT   er.ResourceId,
         Count(1) AS TotalRecords,
         GETDATE() AS DiscoveredOn
FROM     ExpenseReport er WITH (NOLOCK)
         INNER JOIN Resources r WITH (NOLOCK)
           ON r.ResourceId = er.ResourceId
              AND r.EnableNotification = 0x1
              AND r.Deleted = 0x0
WHERE    er.Deleted = 0x0
         AND ExpenseReportStatusId = 'A'
GROUP BY er.ResourceId
";

        /// <summary>
        /// Initialize an instance of ApprovedExpenseReportRepository.
        /// </summary>
        /// <param name="connectionProvider">The connection provider.</param>
        public ApprovedExpenseReportRepository(IConnectionProvider connectionProvider)
        {
            this._connectionProvider = connectionProvider ?? throw new ArgumentNullException(nameof(connectionProvider));
        }

        /// <summary>
        /// Gets the pending approved expense report resource reminder notifications.
        /// </summary>
        /// <returns>The resource reminder notifications.</returns>
        public async Task<IEnumerable<ResourceReminderNotificationDTO>> PopulateNotificationsAsync()
        {
            using (var connection = this._connectionProvider.GetConnection())
            {
                // ToList fills the list before the using block disposes the connection, so the
                // caller's list does not need the connection.
                return (await connection.QueryAsync<ResourceReminderNotificationDTO>(sql: Query).ConfigureAwait(false)).ToList();
            }
        }
    }
}
