/*
 * Collects rejected time entries (ApprovalStatus 'R') from StandardTaskTime, Time and RequestTime.
 * For each resource with notifications enabled and not deleted, it returns one row with the number
 * of entries and the earliest booked date.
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
    public class RejectedTimeRepository : IResourceReminderRepository
    {
        /// <summary>
        /// The three sources are merged with UNION ALL under one BookedDate column, taken from
        /// DateBooked, TimeDate and StartTime. Time and RequestTime rows count only while
        /// SubmittedForApproval is 0, but StandardTaskTime rows are not filtered on it. Data is
        /// MIN(BookedDate), so a resource with rejected entries booked on two different days gets
        /// the earlier day and TotalRecords 2.
        /// </summary>
        private const string Query = @"
SELECT   T.ResourceId,
         MIN(T.BookedDate) AS Data,
         Count(1) AS TotalRecords,
         GETDATE() AS DiscoveredOn
FROM     (SELECT stt.ResourceId,
                 (stt.DateBooked) AS BookedDate
          FROM   StandardTaskTime stt WITH (NOLOCK)
          WHERE  stt.ResourceId IS NOT NULL 
                 AND ISNULL(stt.ApprovalStatus,'') = 'R'
          UNION ALL
          SELECT t.ResourceId,
                 (t.TimeDate) BookedDate
          FROM   [Time] t WITH (NOLOCK)
          WHERE  t.SubmittedForApproval = 0x0
                 AND ISNULL(t.ApprovalStatus,'') = 'R'
                 AND t.ResourceId IS NOT NULL
          UNION ALL
          SELECT rt.ResourceId,
                 (rt.StartTime) AS BookedDate
          FROM   RequestTime rt WITH (NOLOCK)
          WHERE  rt.SubmittedForApproval = 0x0
                 AND ISNULL(rt.ApprovalStatus,'') = 'R'
                 AND rt.ResourceId IS NOT NULL) T
         INNER JOIN Resources r WITH (NOLOCK)
           ON r.ResourceId = T.ResourceId
              AND r.EnableNotification = 0x1
              AND r.Deleted = 0x0
GROUP BY T.ResourceId
";


        private readonly IConnectionProvider _connectionProvider;

        public RejectedTimeRepository(IConnectionProvider connectionProvider)
        {
            // Throws ArgumentNullException for a null provider.
            _connectionProvider = connectionProvider ?? throw new ArgumentNullException(nameof(connectionProvider));
        }


        public async Task<IEnumerable<ResourceReminderNotificationDTO>> PopulateNotificationsAsync()
        {
            using (var connection = _connectionProvider.GetConnection())
            {
                // Dapper fills the DTOs by column name, so Data lands in the member of that name;
                // ToList reads everything before the connection is disposed.
                return (await connection.QueryAsync<ResourceReminderNotificationDTO>(Query).ConfigureAwait(false)).ToList();
            }
        }

    }
}
