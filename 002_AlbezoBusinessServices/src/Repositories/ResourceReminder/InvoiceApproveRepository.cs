/*
 * Counts, per approver, the engagements that have invoices waiting at the first or second approval
 * level. It returns one ResourceReminderNotificationDTO per approver with the count and the
 * server's current time. Only resources that are not deleted and have notifications enabled are
 * returned. PopulateNotificationsAsync runs the query on a connection from the provider and
 * returns the rows as a list.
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
    public class InvoiceApproveRepository : IResourceReminderRepository
    {
        private const string Query = @"
DECLARE  @NullId UNIQUEIDENTIFIER = '00000000-0000-0000-0000-000000000000';
WITH cte(EngagementId,InvoiceStatus)
     AS (SELECT DISTINCT EngagementId,
                         [Status]
         FROM   Invoice WITH (NOLOCK)
         WHERE  Deleted = 0x00
                AND [Status] IN ('PA','P2A')),
     cteResources(ResourceId)
     AS (SELECT e.BillingManagerId ResourceId
         FROM   cte
                INNER JOIN Engagement e WITH (NOLOCK)
                  ON cte.EngagementId = e.EngagementId
                     AND cte.InvoiceStatus = 'PA'
                     AND e.Deleted = 0x00
                     AND e.DelegateInvoiceApproverId = @NullId
         UNION ALL
         SELECT e.DelegateInvoiceApproverId ResourceId
         FROM   cte
                INNER JOIN Engagement e WITH (NOLOCK)
                  ON cte.EngagementId = e.EngagementId
                     AND cte.InvoiceStatus = 'PA'
                     AND e.Deleted = 0x00
                     AND e.DelegateInvoiceApproverId <> @NullId
         UNION ALL
         SELECT e.SecondLevelApprover ResourceId
         FROM   cte
                INNER JOIN Engagement e WITH (NOLOCK)
                  ON cte.EngagementId = e.EngagementId
                     AND cte.InvoiceStatus = 'P2A'
                     AND e.Deleted = 0x00
                     AND e.SecondLevelApprover <> @NullId
                     AND e.DelegateSLInvoiceApproverId = @NullId
         UNION ALL
         SELECT e.DelegateSLInvoiceApproverId ResourceId
         FROM   cte
                INNER JOIN Engagement e WITH (NOLOCK)
                  ON cte.EngagementId = e.EngagementId
                     AND cte.InvoiceStatus = 'P2A'
                     AND e.Deleted = 0x00
                     AND e.DelegateSLInvoiceApproverId <> @NullId)
SELECT   cte.ResourceId,
         Count(1) AS TotalRecords,
         GETDATE() AS DiscoveredOn
FROM     cteResources cte
         INNER JOIN Resources r WITH (NOLOCK)
           ON r.ResourceId = cte.ResourceId
              AND r.EnableNotification = 0x1
              AND r.Deleted = 0x0
GROUP BY cte.ResourceId
";
        private readonly IConnectionProvider _connectionProvider;

        public InvoiceApproveRepository(IConnectionProvider connectionProvider)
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
