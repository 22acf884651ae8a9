/*
 * Counts, per resource with notifications enabled and not deleted, incomplete task assignments on
 * active 'SR' projects whose periodic status report is overdue. It returns one row per resource
 * with the count and the server's time. Which of two otherwise identical SELECTs runs depends on
 * whether a non-deleted metric definition with RawDataCode 'TSK' exists: if one exists, locked
 * tasks and assignments are counted too; if not, both must be unlocked.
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
    public class UnstatusedTaskRepository : IResourceReminderRepository
    {
        /// <summary>
        /// Both branches apply two date tests. First, the current period start is FirstStatus plus
        /// the elapsed week boundaries rounded down to a multiple of StatusFrequency. For example,
        /// 10 boundaries with StatusFrequency 4 gives 10 - 10 % 4 = 8 weeks, and StatusDate (or
        /// PlannedStart when null) must fall before 27 days (4 * 7 - 1) ahead of that start.
        /// Second, a dated assignment needs StatusDate + 28 days before now; an undated one needs
        /// Statused = 0 and FirstStatus + 28 days before now.
        /// </summary>
        private const string Query = @"
DECLARE  @NullId UNIQUEIDENTIFIER = '{00000000-0000-0000-0000-000000000000}';
IF EXISTS (SELECT TOP 1 1
           FROM   ipistdMetric i WITH (nolock)
                  INNER JOIN ipiMetricCalc c WITH (nolock)
                    ON i.metricCalcId = c.MetricCalcId
                  INNER JOIN IPIMetric ip WITH (nolock)
                    ON ip.stdMetricId = i.stdMetricId
           WHERE  c.RawDataCode = 'TSK'
                  AND i.deleted = 0
                  AND c.deleted = 0
                  AND ip.deleted = 0)
  BEGIN
    SELECT   ta.ResourceId,
             Count(1) AS TotalRecords,
             GETDATE() AS DiscoveredOn
    FROM     TaskAssignment ta WITH (NOLOCK)
             INNER JOIN Project p WITH (NOLOCK)
               ON ta.ProjectId = p.ProjectId
             INNER JOIN Tasks t WITH (NOLOCK)
               ON ta.TaskId = t.TaskId
             INNER JOIN Resources r WITH (NOLOCK)
               ON r.ResourceId = ta.ResourceId
                  AND r.EnableNotification = 0x1
                  AND r.Deleted = 0x0
    WHERE    ta.ResourceId IS NOT NULL 
             AND ta.ResourceId <> @NullId
             AND p.ProjectType = 'SR'
             AND ta.StatusNotRequired = 0x0
             AND p.ProjectStatus = 'A'
             AND p.StatusFrequency > 0
             AND p.FirstStatus < GETDATE()
             AND ta.Deleted = 0x0
             AND t.Deleted = 0x0
             AND p.Deleted = 0x0
             AND IsNull(ta.TaskStatus,'') <> 'C'
             AND IsNULL(ta.StatusDate,TA.PlannedStart) < DATEADD(DAY,((p.StatusFrequency
                                                                         * 7)
                                                                        - 1)
                                                                       * -1,(SELECT DATEADD(week,DATEDIFF(week,pp.FirstStatus,GETDATE())
                                                                                                   - DATEDIFF(week,pp.FirstStatus,GETDATE())%pp.StatusFrequency,
                                                                                            pp.FirstStatus)
                                                                             FROM   Project pp WITH (nolock)
                                                                             WHERE  p.ProjectId = pp.ProjectId
                                                                                    AND pp.ProjectStatus = 'A'
                                                                                    AND pp.StatusFrequency > 0))
             AND ((ta.StatusDate IS NOT NULL 
                   AND DATEADD(DAY,(p.statusFrequency
                                      * 7),ta.StatusDate) < GETDATE())
                   OR (ta.StatusDate IS NULL 
                       AND ta.Statused = 0x0
                       AND DATEADD(DAY,(p.statusFrequency
                                          * 7),p.FirstStatus) < GETDATE()))
    GROUP BY ta.ResourceId
  END;
ELSE
  BEGIN
    SELECT   ta.ResourceId,
             Count(1) AS TotalRecords,
             GETDATE() AS DiscoveredOn
    FROM     TaskAssignment ta WITH (NOLOCK)
             INNER JOIN Project p WITH (NOLOCK)
               ON ta.ProjectId = p.ProjectId
             INNER JOIN Tasks t WITH (NOLOCK)
               ON ta.TaskId = t.TaskId
             INNER JOIN Resources r WITH (NOLOCK)
               ON r.ResourceId = ta.ResourceId
                  AND r.EnableNotification = 0x1
                  AND r.Deleted = 0x0
    WHERE    ta.ResourceId IS NOT NULL 
             AND ta.ResourceId <> @NullId
             AND p.ProjectType = 'SR'
             AND p.ProjectStatus = 'A'
             AND ta.StatusNotRequired = 0x0
             AND p.StatusFrequency > 0
             AND p.FirstStatus < GETDATE()
             AND t.Locked = 0x0
             AND ta.Locked = 0x0
             AND ta.Deleted = 0x0
             AND t.Deleted = 0x0
             AND p.Deleted = 0x0
             AND IsNull(ta.TaskStatus,'') <> 'C'
             AND IsNULL(ta.StatusDate,TA.PlannedStart) < DATEADD(DAY,((p.StatusFrequency
                                                                         * 7)
                                                                        - 1)
                                                                       * -1,(SELECT DATEADD(week,DATEDIFF(week,pp.FirstStatus,GETDATE())
                                                                                                   - DATEDIFF(week,pp.FirstStatus,GETDATE())%pp.StatusFrequency,
                                                                                            pp.FirstStatus)
                                                                             FROM   Project pp WITH (nolock)
                                                                             WHERE  p.ProjectId = pp.ProjectId
                                                                                    AND pp.ProjectStatus = 'A'
                                                                                    AND pp.StatusFrequency > 0))
             AND ((ta.StatusDate IS NOT NULL 
                   AND DATEADD(DAY,(p.statusFrequency
                                      * 7),ta.StatusDate) < GETDATE())
                   OR (ta.StatusDate IS NULL 
                       AND ta.Statused = 0x0
                       AND DATEADD(DAY,(p.statusFrequency
                                          * 7),p.FirstStatus) < GETDATE()))
    GROUP BY ta.ResourceId
  END;
";


        private readonly IConnectionProvider _connectionProvider;

        /// <summary>
        /// Rejects a null provider up front, so PopulateNotificationsAsync cannot later fail on a
        /// null field.
        /// </summary>
        public UnstatusedTaskRepository(IConnectionProvider connectionProvider)
        {
            _connectionProvider = connectionProvider ?? throw new ArgumentNullException(nameof(connectionProvider));
        }


        /// <summary>
        /// Returns one DTO per resource with at least one overdue assignment, and an empty list
        /// when there are none.
        /// </summary>
        public async Task<IEnumerable<ResourceReminderNotificationDTO>> PopulateNotificationsAsync()
        {
            // The using block disposes the connection on return or when the query throws.
            using (var connection = _connectionProvider.GetConnection())
            {
                // Only one IF branch executes, so the batch yields exactly one result set, which
                // is the one QueryAsync reads. ToList builds the list before disposal, and
                // ConfigureAwait(false) avoids resuming on the caller's context.
                return (await connection.QueryAsync<ResourceReminderNotificationDTO>(Query).ConfigureAwait(false)).ToList();
            }
        }

    }
}
