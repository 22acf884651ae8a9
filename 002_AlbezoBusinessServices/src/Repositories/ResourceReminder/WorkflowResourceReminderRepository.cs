/*
 * Builds resource reminders from the dbo.FT_WFResourceReminders table-valued function. Rows are
 * grouped by resource and by its Entity column, so one resource can yield several rows, one per
 * Entity value. Only resources with notifications enabled and not deleted are kept.
 */
namespace Albezo.BusinessServices.Repositories.ResourceReminder
{
    using System.Threading.Tasks;
    using Albezo.BusinessServices.WebEntities.ResourceReminder;
    using Dapper;

    using System.Collections.Generic;
    using System.Linq;
    using Albezo.CommonServices.Framework;

    public class WorkflowResourceReminderRepository : IResourceReminderRepository
    {
        private readonly IConnectionProvider _connectionProvider;
        /// <summary>
        /// Entity is returned as Data, and TotalRecords is the number of function rows per resource
        /// and Entity pair. DiscoveredOn is the database server's current time.
        /// </summary>
        private const string Query = @"
SELECT   wfr.ResourceId,
         Entity AS Data,
         Count(1) AS TotalRecords,
         GETDATE() AS DiscoveredOn
FROM     dbo.[FT_WFResourceReminders]() wfr
         INNER JOIN Resources r WITH (NOLOCK)
           ON r.ResourceId = wfr.ResourceId
              AND r.EnableNotification = 0x1
              AND r.Deleted = 0x0
GROUP BY wfr.ResourceId,
         Entity
";
        public WorkflowResourceReminderRepository(IConnectionProvider connectionProvider)
        {
            _connectionProvider = connectionProvider;
        }

        public async Task<IEnumerable<ResourceReminderNotificationDTO>> PopulateNotificationsAsync()
        {
            using (var connection = _connectionProvider.GetConnection())
            {
                // Each call gets its own connection from the provider and disposes it on return.
                // The results are copied into a list before the connection is released.
                return (await connection.QueryAsync<ResourceReminderNotificationDTO>(Query).ConfigureAwait(false)).ToList();
            }
        }
    }

}
