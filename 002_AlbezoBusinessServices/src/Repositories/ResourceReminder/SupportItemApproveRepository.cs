/*
 * Counts the public, undeleted KnowledgeBase items that are not yet approved. That same total is
 * returned once for each manager of a non-deleted help desk, provided the manager has
 * notifications enabled and is not deleted.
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
    public class SupportItemApproveRepository : IResourceReminderRepository
    {
        private readonly IConnectionProvider _connectionProvider;

        public SupportItemApproveRepository(IConnectionProvider connectionProvider)
        {
            _connectionProvider = connectionProvider ?? throw new ArgumentNullException(nameof(connectionProvider));
        }


        public async Task<IEnumerable<ResourceReminderNotificationDTO>> PopulateNotificationsAsync()
        {
            using (var connection = _connectionProvider.GetConnection())
            {
                // Returns an empty list when there is nothing pending or no qualifying manager.
                return (await connection.QueryAsync<ResourceReminderNotificationDTO>(Query).ConfigureAwait(false)).ToList();
            }
        }



        const string Query = @"
DECLARE  @TotalRecords NUMERIC(8)
SELECT @TotalRecords = COUNT(1)
FROM   KnowledgeBase WITH (NOLOCK)
WHERE  Approved = 0x0
       AND Deleted = 0x0
       AND IsPublic = 0x1
SELECT   hd.HelpDeskMgr ResourceId,
         @TotalRecords AS TotalRecords,
         GETDATE() AS DiscoveredOn
FROM     HelpDesk hd WITH (NOLOCK)
         INNER JOIN Resources r WITH (NOLOCK)
           ON r.ResourceId = hd.HelpDeskMgr
              AND r.Deleted = 0x0
              AND r.EnableNotification = 0x1
WHERE    hd.Deleted = 0x0
         AND @TotalRecords > 0
GROUP BY hd.HelpDeskMgr
";
    }
}
