/*
 * Counts, per approver, the TimeApproverRecords rows naming them. It returns one
 * ResourceReminderNotificationDTO per approver through PopulateNotificationsAsync, with the count
 * and the server's current time.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Threading.Tasks;
using Dapper;
using Albezo.CommonServices.Framework;
using Albezo.BusinessServices.WebEntities.ResourceReminder;

using Albezo.CommonServices.Enumerations;
namespace Albezo.BusinessServices.Repositories.ResourceReminder
{
    public class TimeApproveRepository : IResourceReminderRepository
    {
        /// <summary>
        /// No status or deleted filter is applied to TimeApproverRecords itself, so every row with
        /// a non-null ApproverId counts. Only the joined resource must be non-deleted with
        /// notifications enabled. An approver named on four rows gets TotalRecords 4.
        /// </summary>
        private const string Query = @"
SELECT   tar.ApproverId AS ResourceId,
         COUNT(1) AS TotalRecords,
         GETDATE() AS DiscoveredOn
FROM     TimeApproverRecords tar WITH (NOLOCK)
         INNER JOIN Resources r WITH (NOLOCK)
           ON r.ResourceId = tar.ApproverId
              AND r.Deleted = 0x0
              AND r.EnableNotification = 0x1
WHERE    ApproverId IS NOT NULL
GROUP BY ApproverId
";
        private readonly IConnectionProvider _connectionProvider;

        public TimeApproveRepository(IConnectionProvider connectionProvider)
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
