/*
 * Counts, per resource with notifications enabled and not deleted, the rejected requests (status
 * 'REJ') that dbo.F_IsReqAvail reports as available to that resource. It returns one row per
 * resource with the count and the server's current time.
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
    public class RejectedRequestsRepository : IResourceReminderRepository
    {
        private readonly IConnectionProvider _connectionProvider;

        public RejectedRequestsRepository(IConnectionProvider connectionProvider)
        {
            _connectionProvider = connectionProvider ?? throw new ArgumentNullException(nameof(connectionProvider));
        }


        /// <summary>
        /// Each call opens its own connection from the provider and disposes it before returning
        /// the materialized list.
        /// </summary>
        public async Task<IEnumerable<ResourceReminderNotificationDTO>> PopulateNotificationsAsync()
        {
            using (var connection = _connectionProvider.GetConnection())
            {
                return (await connection.QueryAsync<ResourceReminderNotificationDTO>(Query).ConfigureAwait(false)).ToList();
            }
        }



        /// <summary>
        /// A rejected request is attributed to its Initiator. It is also attributed to its
        /// CreatedBy when the Initiator has no Resources row, and both rows pass through UNION ALL.
        /// dbo.F_IsReqAvail is called with the candidate resource, request, help desk and queue ids
        /// and a trailing 0; a row is kept only when it returns more than zero. Because the final
        /// inner join on Resources drops unknown ids, a request with an unknown Initiator can only
        /// count through CreatedBy.
        /// </summary>
        const string Query = @"
WITH cte
     AS (SELECT ResourceId
         FROM   (SELECT r.Initiator ResourceId,
                        r.RequestId,
                        r.HelpDeskId,
                        r.QueueId
                 FROM   Request r WITH (NOLOCK)
                 WHERE  r.RequestStatus = 'REJ'
                 UNION ALL
                 SELECT r.CreatedBy ResourceId,
                        r.RequestId,
                        r.HelpDeskId,
                        r.QueueId
                 FROM   Request r WITH (NOLOCK)
                        LEFT OUTER JOIN Resources re WITH (NOLOCK)
                          ON r.Initiator = re.ResourceID
                 WHERE  r.RequestStatus = 'REJ'
                        AND re.ResourceID IS NULL) AS a
         WHERE  dbo.F_IsReqAvail(a.ResourceId,a.RequestId,a.HelpDeskId,a.QueueId,
                                 0) > 0)
SELECT   cte.ResourceId,
         Count(1) AS TotalRecords,
         GETDATE() AS DiscoveredOn
FROM     cte
         INNER JOIN Resources r WITH (NOLOCK)
           ON r.ResourceId = cte.ResourceId
              AND r.EnableNotification = 0x1
              AND r.Deleted = 0x0
GROUP BY cte.ResourceId
";

    }
}
