/*
 * Counts, per resource with notifications enabled and not deleted, task assignments past their
 * forecast finish that still have remaining hours on active projects of type 'SR'. It returns one
 * row per resource with that count and the server's current time. Deleted or locked assignments
 * and tasks, deleted projects, and assignments with StatusNotRequired set are skipped.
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
    public class LateTaskRepository : IResourceReminderRepository
    {
        /// <summary>
        /// Only assignments whose taskstatus is null or 'A' count. For example, a resource with
        /// three overdue assignments, one of which has remaininghours 0, gets TotalRecords 2. A
        /// resource with no matching assignment produces no row at all.
        /// </summary>
        private const string Query = @"
SELECT   ta.ResourceId,
         Count(1) AS TotalRecords,
         GETDATE() AS DiscoveredOn
FROM     TaskAssignment ta WITH (NOLOCK)
         INNER JOIN Tasks t WITH (NOLOCK)
           ON ta.TaskId = t.TaskId
         INNER JOIN Project p WITH (NOLOCK)
           ON t.projectid = p.projectid
         INNER JOIN Resources r WITH (NOLOCK)
           ON r.ResourceId = ta.ResourceId
              AND r.EnableNotification = 0x1
              AND r.Deleted = 0x0
WHERE    ta.Deleted = 0x0
         AND ta.ResourceId <> '{00000000-0000-0000-0000-000000000000}'
         AND t.deleted = 0x0
         AND t.Locked = 0x0
         AND ta.Locked = 0x0
         AND (ta.taskstatus IS NULL 
               OR ta.taskstatus = 'A')
         AND ta.forecastfinish < GETDATE()
         AND ta.remaininghours > 0
         AND p.ProjectStatus = 'A'
         AND p.ProjectType = 'SR'
         AND ta.statusnotrequired = 0x0
         AND p.deleted = 0x0
GROUP BY ta.ResourceId
";


        private readonly IConnectionProvider _connectionProvider;

        public LateTaskRepository(IConnectionProvider connectionProvider)
        {
            // A null provider is rejected here, so later calls can use the field without a null
            // check.
            _connectionProvider = connectionProvider ?? throw new ArgumentNullException(nameof(connectionProvider));
        }


        public async Task<IEnumerable<ResourceReminderNotificationDTO>> PopulateNotificationsAsync()
        {
            using (var connection = _connectionProvider.GetConnection())
            {
                // Dapper binds columns to DTO members by name; ToList finishes reading before the
                // using block disposes the connection.
                return (await connection.QueryAsync<ResourceReminderNotificationDTO>(Query).ConfigureAwait(false)).ToList();
            }
        }

    }
}
