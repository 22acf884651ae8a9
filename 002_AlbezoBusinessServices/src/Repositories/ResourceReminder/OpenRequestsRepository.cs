/*
 * Counts, for each resource with notifications enabled and not deleted, the Request rows whose
 * RequestStatus is none of 'clo', 'can' or 'rej'. It returns one row per resource.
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
    public class OpenRequestsRepository : IResourceReminderRepository
    {
        /// <summary>
        /// Data and TotalRecords carry the same count, so a resource with five such requests gets 5
        /// in both. DiscoveredOn comes from the database server's clock.
        /// </summary>
        private const string Query = @"
SELECT   req.ResourceId,
         Count(1) AS Data,
         Count(1) AS TotalRecords,
         GETDATE() AS DiscoveredOn    
FROM     Request req WITH (NOLOCK)
         INNER JOIN Resources r WITH (NOLOCK)
           ON r.ResourceId = req.ResourceId
              AND r.Deleted = 0x0
              AND r.EnableNotification = 0x1
              AND r.Deleted = 0x0
WHERE    RequestStatus NOT IN ('clo','can','rej')
GROUP BY req.ResourceId
";


        private readonly IConnectionProvider _connectionProvider;

        public OpenRequestsRepository(IConnectionProvider connectionProvider)
        {
            // Throws ArgumentNullException when no provider is given.
            _connectionProvider = connectionProvider ?? throw new ArgumentNullException(nameof(connectionProvider));
        }


        public async Task<IEnumerable<ResourceReminderNotificationDTO>> PopulateNotificationsAsync()
        {
            using (var connection = _connectionProvider.GetConnection())
            {
                // Returns an empty list when no resource has a matching request.
                return (await connection.QueryAsync<ResourceReminderNotificationDTO>(Query).ConfigureAwait(false)).ToList();
            }
        }

    }
}
