/*
 * Counts, for each approver resource, the engagements waiting on that resource for credit note
 * approval, giving reminder rows. Engagements with a live credit note in status 'PA' go to the
 * first-level approver, and those with status 'P2A' go to the second-level approver. Both lists
 * are merged and counted per resource. PopulateNotificationsAsync runs the query on a fresh
 * connection and returns the rows as a list.
 */
namespace Albezo.BusinessServices.Repositories.ResourceReminder
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading.Tasks;
    using Albezo.BusinessServices.WebEntities.ResourceReminder;
    using Albezo.CommonServices.Framework;
    using Dapper;

    /// <summary>
    /// Represents a credit note approve repository.
    /// </summary>
    public class CreditNoteApproveRepository : IResourceReminderRepository
    {
        private readonly IConnectionProvider _connectionProvider;

        private const string Query = @"
DECLARE  @NullId UNIQUEIDENTIFIER = '00000000-0000-0000-0000-000000000000';
WITH cte_Enagagement_PA(EngagementId,BillingManagerId,DelegateInvoiceApproverId,SecondLevelApprover,DelegateSLInvoiceApproverId)
     AS (SELECT EngagementId,
                BillingManagerId,
                DelegateInvoiceApproverId,
                SecondLevelApprover,
                DelegateSLInvoiceApproverId
         FROM   Engagement e WITH (NOLOCK)
         WHERE  e.Deleted = 0x0
                AND EXISTS (SELECT TOP 1 1
                            FROM   CreditNotes c WITH (NOLOCK)
                            WHERE  c.Deleted = 0x00
                                   AND c.EngagementID = e.EngagementID
                                   AND c.[Status] = 'PA')),
     cte_Enagagement_P2A(EngagementId,BillingManagerId,DelegateInvoiceApproverId,SecondLevelApprover,DelegateSLInvoiceApproverId)
     AS (SELECT EngagementId,
                BillingManagerId,
                DelegateInvoiceApproverId,
                SecondLevelApprover,
                DelegateSLInvoiceApproverId
         FROM   Engagement e WITH (NOLOCK)
         WHERE  e.Deleted = 0x0
                AND EXISTS (SELECT TOP 1 1
                            FROM   CreditNotes c WITH (NOLOCK)
                            WHERE  c.Deleted = 0x00
                                   AND c.EngagementID = e.EngagementID
                                   AND c.[Status] = 'P2A')),
     cteResources(ResourceId)
     AS (SELECT CASE 
                  WHEN e.DelegateInvoiceApproverId <> @NullId
                  THEN e.DelegateInvoiceApproverId
                  ELSE e.BillingManagerId
                END AS ResourceId
         FROM   cte_Enagagement_PA e WITH (NOLOCK)
         UNION ALL
         SELECT CASE 
                  WHEN e.DelegateSLInvoiceApproverId <> @NullId
                  THEN e.DelegateSLInvoiceApproverId
                  ELSE e.SecondLevelApprover
                END AS ResourceId
         FROM   cte_Enagagement_P2A e WITH (NOLOCK))
SELECT   cr.ResourceId,
         Count(1) AS TotalRecords,
         GETDATE() AS DiscoveredOn
FROM     cteResources cr
         INNER JOIN Resources r WITH (NOLOCK)
           ON r.ResourceId = cr.ResourceId
              AND r.EnableNotification = 0x1
              AND r.Deleted = 0x0
GROUP BY cr.ResourceId
";

        /// <summary>
        /// Initialize an instance of CreditNoteApproveRepository.
        /// </summary>
        /// <param name="connectionProvider">The connection provider.</param>
        public CreditNoteApproveRepository(IConnectionProvider connectionProvider)
        {
            this._connectionProvider = connectionProvider ?? throw new ArgumentNullException(nameof(connectionProvider));
        }

        /// <summary>
        /// Gets the credit note approve resource reminder notifications.
        /// </summary>
        /// <returns>The resource reminder notifications.</returns>
        public async Task<IEnumerable<ResourceReminderNotificationDTO>> PopulateNotificationsAsync()
        {
            // The connection is disposed when the block exits. ToList fills the rows first, so the
            // returned list stands alone.
            using (var connection = this._connectionProvider.GetConnection())
            {
                return (await connection.QueryAsync<ResourceReminderNotificationDTO>(sql: Query).ConfigureAwait(false)).ToList();
            }
        }
    }
}
