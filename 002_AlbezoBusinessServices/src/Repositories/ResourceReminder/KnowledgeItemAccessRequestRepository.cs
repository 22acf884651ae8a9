/*
 * Counts, for each resource with notifications enabled and not deleted, the open-for-approval
 * RoutingSlip entries tied to KMRequest rows, and returns one row per resource with that count and
 * the database server's current time. A resource is reached either as the slip's ParticipantId
 * directly or through a ResourceRole whose RoleId equals that ParticipantId.
 * PopulateNotificationsAsync runs the single query on a connection from the injected provider and
 * returns the rows as a list.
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
    public class KnowledgeItemAccessRequestRepository : IResourceReminderRepository
    {
        private readonly IConnectionProvider _connectionProvider;

        /// <summary>
        /// Throws ArgumentNullException on a null provider, so the error surfaces at construction
        /// rather than at the first query.
        /// </summary>
        public KnowledgeItemAccessRequestRepository(IConnectionProvider connectionProvider)
        {
            _connectionProvider = connectionProvider ?? throw new ArgumentNullException(nameof(connectionProvider));
        }


        public async Task<IEnumerable<ResourceReminderNotificationDTO>> PopulateNotificationsAsync()
        {
            // The using block disposes the connection when the method leaves, whether the query
            // succeeds or throws.
            using (var connection = _connectionProvider.GetConnection())
            {
                // ToList materializes the rows before the connection is disposed;
                // ConfigureAwait(false) lets the continuation run without the caller's
                // synchronization context.
                return (await connection.QueryAsync<ResourceReminderNotificationDTO>(Query).ConfigureAwait(false)).ToList();
            }
        }



        /// <summary>
        /// The two halves are joined with UNION ALL, so duplicates are kept and each one counts: a
        /// resource named directly on two open slips and holding the role named on a third gets
        /// TotalRecords 3. Each half also requires a matching KMAttachment and a Resources row for
        /// the request's creator, so slips whose request lacks either are not counted.
        /// </summary>
        const string Query = @"
WITH cte
     AS (SELECT rs.ParticipantId ResourceId
         FROM   RoutingSlip rs WITH (NOLOCK)
                INNER JOIN KMRequest kmr WITH (NOLOCK)
                  ON rs.RoutingSlipId = kmr.KmRequestId
                INNER JOIN Resources res WITH (NOLOCK)
                  ON kmr.CreatedBy = res.ResourceId
                INNER JOIN KMAttachment km WITH (NOLOCK)
                  ON km.Attachmentid = kmr.Attachmentid
         WHERE  rs.AvailableForApproval = 0x01
         UNION ALL
         SELECT rr.ResourceId
         FROM   RoutingSlip rs WITH (NOLOCK)
                INNER JOIN ResourceRole rr WITH (NOLOCK)
                  ON rr.RoleId = rs.ParticipantId
                INNER JOIN KMRequest kmr WITH (NOLOCK)
                  ON rs.RoutingSlipId = kmr.KMRequestId
                INNER JOIN KMAttachment km WITH (NOLOCK)
                  ON km.Attachmentid = kmr.Attachmentid
                INNER JOIN Resources res WITH (NOLOCK)
                  ON kmr.CreatedBy = res.ResourceId
         WHERE  rs.AvailableForApproval = 0x01)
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
