/*
 * Counts each notifiable resource's unsubmitted time entries whose ApprovalStatus is null or
 * empty, drawn from StandardTaskTime, Time and RequestTime. It returns the count, the earliest
 * booked date as Data, and a Priority of 2 or 3. Priority 3 marks overdue time, judged against a
 * weekly payroll cycle or, when the server setting allows, against month end.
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
using TuesPechkin;

namespace Albezo.BusinessServices.Repositories.ResourceReminder
{
    public class UnsubmittedTimeRepository : IResourceReminderRepository
    {
        /// <summary>
        /// WeekCountAfterFirstPayroll is whole weeks from FirstPayroll to today, for weekly ('W')
        /// payroll rows only. Priority is 3 when the earliest entry after FirstPayroll falls before
        /// FirstPayroll + 7 * weeks + 1 days; with FirstPayroll 16 days ago, weeks = 2, so entries
        /// before day 15 count as late. It is also 3 when MonthEndTimeSubmissionEnabled is set and
        /// that entry's year or month is below today's. Without a weekly payroll row the result is
        /// always 2. The cross join repeats each row once per ServerSettings row.
        /// </summary>
        private const string Query = @"
DECLARE @TodayDate AS DATE = CAST(getdate() AS DATE);
WITH CTEWR (ResourceId, FirstPayroll, WeekCountAfterFirstPayroll)
	AS (SELECT	ResourceId,
				FirstPayroll,
				FLOOR((DATEDIFF(d, FirstPayroll, @TodayDate)) / 7)
		FROM	ResourcePayroll WITH (NOLOCK) 
		WHERE	CertificationCycle = 'W'),
CTE (ResourceId, Date, TotalRecords, MinDateInPayroll)
	AS (SELECT   T.ResourceId,
			 MIN(T.BookedDate),
			 COUNT(1) AS TotalRecords,
			 MIN(CASE WHEN T.BookedDate > CTEWR.FirstPayroll THEN T.BookedDate ELSE NULL END)
		FROM	(SELECT ResourceId,
						DateBooked AS BookedDate
				 FROM   StandardTaskTime WITH (NOLOCK)
				 WHERE  SubmittedForApproval = 0x0 
					AND ISNULL(ApprovalStatus,'') = ''
				 UNION ALL
				 SELECT ResourceId,
						TimeDate BookedDate
				 FROM   [Time] WITH (NOLOCK)
				 WHERE  SubmittedForApproval = 0x0
					AND ISNULL(ApprovalStatus,'') = ''
				 UNION ALL
				 SELECT ResourceId,
						StartTime AS BookedDate
				 FROM   RequestTime WITH (NOLOCK)
				 WHERE  SubmittedForApproval = 0x0
					AND ISNULL(ApprovalStatus,'') = ''
				 ) T
		INNER JOIN Resources r WITH (NOLOCK)
			ON r.ResourceId = T.ResourceId
				AND r.EnableNotification = 0x1
				AND r.Deleted = 0x0
		LEFT OUTER JOIN CTEWR ON T.ResourceId = CTEWR.ResourceId
		GROUP BY T.ResourceId)
SELECT	CTE.ResourceId, 
		CTE.Date AS Data, 
		CTE.TotalRecords, 
		GETDATE() AS DiscoveredOn,
		CASE WHEN CTEWR.FirstPayroll IS NOT NULL AND 
				  CTE.MinDateInPayroll IS NOT NULL AND
		          (CTE.MinDateInPayroll < DATEADD(D, (7 * (CASE WHEN CTEWR.WeekCountAfterFirstPayroll < 0 
														 THEN CTEWR.WeekCountAfterFirstPayroll + 1
														 ELSE CTEWR.WeekCountAfterFirstPayroll
													END) 
												    ) + 1, CTEWR.FirstPayroll)
				    OR ss.MonthEndTimeSubmissionEnabled = 0x01 AND (YEAR(CTE.MinDateInPayroll) < YEAR(@TodayDate) OR MONTH(CTE.MinDateInPayroll) < MONTH(@TodayDate) ) )
			 THEN 3
			 ELSE 2
		END AS Priority
FROM CTE 
LEFT OUTER JOIN CTEWR 
	ON CTEWR.ResourceId = CTE.ResourceId
CROSS JOIN ServerSettings ss WITH (NOLOCK);
";


        private readonly IConnectionProvider _connectionProvider;

        public UnsubmittedTimeRepository(IConnectionProvider connectionProvider)
        {
            _connectionProvider = connectionProvider ?? throw new ArgumentNullException(nameof(connectionProvider));
        }


        public async Task<IEnumerable<ResourceReminderNotificationDTO>> PopulateNotificationsAsync()
        {
            using (var connection = _connectionProvider.GetConnection())
            {
                // Dapper binds ResourceId, Data, TotalRecords, DiscoveredOn and Priority to the
                // DTO by name; ToList completes before the connection is disposed.
                return (await connection.QueryAsync<ResourceReminderNotificationDTO>(Query).ConfigureAwait(false)).ToList();
            }
        }

    }
}
