/*
 * Finds, for each resource, how many expense approval records are waiting on them. It returns one
 * ResourceReminderNotificationDTO per resource, holding that count and the database server's
 * current time. Each record is credited either to its named approver or to every member of the
 * approver role. Only resources that are not deleted and have notifications enabled are kept.
 * PopulateNotificationsAsync opens a connection from the provider, runs the query through Dapper
 * and returns the rows as a list.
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
    public class ExpenseReportApproveRepository : IResourceReminderRepository
    {
        /// <summary>
        /// Both CTE branches take records in status S, ST or PF on reports with Deleted 0. The
        /// first branch credits ResourceApproverId when it is not null, not the all-zero GUID and
        /// not the record's own ResourceId; for ST or PF it also requires ApproverId to differ from
        /// the all-zero GUID. The second branch takes rows whose ResourceApproverId is the all-zero
        /// GUID and credits every ResourceRole member of ApproverId except the record's ResourceId.
        /// UNION ALL keeps repeats, so a resource named directly on two records and holding the
        /// role on a third gets TotalRecords 3.
        /// </summary>
        private const string Query = @"
WITH cte(ResourceId)
     AS (SELECT Ear.ResourceApproverId AS ResourceId
         FROM   ExpenseReport Er WITH (NOLOCK)
                INNER JOIN Resources R WITH (NOLOCK)
                  ON Er.Resourceid = R.Resourceid
                INNER JOIN ExpenseApproverRecords Ear WITH (NOLOCK)
                  ON Er.ExpenseReportID = Ear.ExpenseReportId
         WHERE  Ear.[Status] IN ('S','ST','PF')
                AND Er.Deleted = 0x0
                AND Ear.ResourceApproverId <> '{00000000-0000-0000-0000-000000000000}'
                AND Ear.ResourceId <> Ear.ResourceApproverId
                AND Ear.ResourceApproverId IS NOT NULL
                AND ((Ear.[Status] IN ('PF','ST')
                      AND Ear.ApproverId <> '{00000000-0000-0000-0000-000000000000}')
                      OR (Ear.[Status] = 'S'))
         UNION ALL
         SELECT Rr.ResourceId
         FROM   ExpenseReport Er WITH (NOLOCK)
                INNER JOIN Resources R WITH (NOLOCK)
                  ON Er.Resourceid = R.Resourceid
                INNER JOIN ExpenseApproverRecords Ear WITH (NOLOCK)
                  ON Er.ExpenseReportID = Ear.ExpenseReportId
                INNER JOIN ResourceRole Rr WITH (NOLOCK)
                  ON Ear.ApproverId = Rr.RoleId
         WHERE  Ear.[Status] IN ('S','ST','PF')
                AND Er.Deleted = 0x0
                AND Ear.ResourceApproverId = '{00000000-0000-0000-0000-000000000000}'
                AND Ear.ResourceId <> Rr.Resourceid
                AND Rr.ResourceId IS NOT NULL)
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
        private readonly IConnectionProvider _connectionProvider;

        public ExpenseReportApproveRepository(IConnectionProvider connectionProvider)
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
