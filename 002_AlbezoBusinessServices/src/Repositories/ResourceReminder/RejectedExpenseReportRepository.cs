/*
 * Counts, per submitting resource, the non-deleted expense reports whose status is RM, RF or RMT.
 * It returns them through PopulateNotificationsAsync as one ResourceReminderNotificationDTO per
 * resource, with the count and the server's current time.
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
    public class RejectedExpenseReportRepository : IResourceReminderRepository
    {
        /// <summary>
        /// The count goes to the report's own ResourceId, not to an approver. A resource with one
        /// report in each of RM, RF and RMT gets TotalRecords 3. Resources that are deleted or have
        /// EnableNotification off are dropped by the inner join, so they produce no row at all
        /// rather than a zero count.
        /// </summary>
        private const string Query = @"
SELECT   er.ResourceId,
         Count(1) AS TotalRecords,
         GETDATE() AS DiscoveredOn
FROM     ExpenseReport er WITH (NOLOCK)
         INNER JOIN Resources r WITH (NOLOCK)
           ON r.ResourceId = er.ResourceId
              AND r.Deleted = 0x0
              AND r.EnableNotification = 0x1
              AND r.Deleted = 0x0
WHERE    er.Deleted = 0x0
         AND (ExpenseReportStatusId = 'RM'
               OR ExpenseReportStatusId = 'RF'
               OR ExpenseReportStatusId = 'RMT')
GROUP BY er.ResourceId
";
        private readonly IConnectionProvider _connectionProvider;

        public RejectedExpenseReportRepository(IConnectionProvider connectionProvider)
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
