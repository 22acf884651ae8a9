/*
 * Supplies the SQL for calendar-based daily demand. PreQuery fills the #Calendar temp table with
 * committed availability entries for the resources in @Resources. GetDemandQuery expands each
 * entry into one row per working day between @OffsetDate and @EndDate. Because the demand query
 * reads #Calendar, it must run after PreQuery in the same session.
 */
using System.Diagnostics.CodeAnalysis;
using Albezo.BusinessServices.ResourceScheduling;

namespace Albezo.BusinessServices.Repositories.WorkforcePlanning
{
	/// <inheritdoc />
	[ExcludeFromCodeCoverage]
	public class CalendarQueryProvider :
		IDailyAllocationByDemandQueryProvider
	{
		private const string DemandPreQuery = @"IF OBJECT_ID('tempdb..#Calendar') IS NOT NULL
DROP TABLE #Calendar;

CREATE TABLE #Calendar
(ResourceId  UNIQUEIDENTIFIER,
 ItemId      UNIQUEIDENTIFIER,
 DemandHours NUMERIC(12, 5),
 Start       DATETIME,
 Finish      DATETIME,
 WeekendOn   BIT
);
INSERT INTO #Calendar
(ResourceId,
 ItemId, 
 DemandHours,
 Start,
 Finish,
 WeekendOn
)
       SELECT ra.ResourceId,
              ra.AvailabilityId,
              CASE
                  WHEN ra.FullDay = 0
                  THEN(CAST(DATEDIFF(ss, ra.StartTime, ra.EndTime) AS DECIMAL) / 3600)
                  ELSE ra.ConversionToDay
              END, 
              ra.ResourceAvailabilityDate,
              ra.EndDate,
              ra.WeekendOn
       FROM ResourceAvailability ra WITH(NOLOCK)
            INNER JOIN @Resources r ON ra.ResourceId = r.Id
            INNER JOIN ScenarioCommittedStatus sc WITH(NOLOCK) ON CAST(ra.Flexible AS VARCHAR(1)) = sc.StatusCode
                                                                  AND sc.Type = 'CAL'
                                                                  AND sc.Committed = 0x1
       WHERE @OffsetDate <= ra.EndDate
             AND ra.NonWorkingDay = 0x0
             AND ra.TaskId IS NULL;
";

		/// <inheritdoc />
		public DemandType DemandType => DemandType.Calendar;

		/// <inheritdoc />
		public string PreQuery => DemandPreQuery;

		/// <inheritdoc />
		public string GetDemandQuery(bool includeSysNonWorkingDays = false)
		{
			// Each entry yields one row per WorkingDays date inside both its own Start to Finish
			// span and the @OffsetDate to @EndDate window. Rows are typed 'CAL', with the
			// availability id as EntityId and null effort reported as 0. Days in
			// ResourceNonWorkingDays are dropped unless the entry has WeekendOn set. When
			// includeSysNonWorkingDays is false, days listed for the resource in
			// SystemNonWorkingDaysDynamic are dropped as well; when it is true, that join and
			// filter are left out.
			return $@"
SELECT tt.ResourceId,
       tt.DemandDate,
       CAST(ISNULL(tt.Effort, 0) AS NUMERIC(12, 5))[Hours],
       'CAL' AS [Type],
       tt.ItemId AS EntityId
FROM
(
    SELECT c.ResourceId,
           wd.WorkingDate DemandDate,
           c.DemandHours Effort,
           c.ItemId
    FROM   #Calendar c
           INNER JOIN WorkingDays wd WITH(NOLOCK)
             ON wd.WorkingDate BETWEEN c.Start AND c.Finish
                AND wd.WorkingDate BETWEEN @OffsetDate AND @EndDate
           LEFT OUTER JOIN ResourceNonWorkingDays rnw WITH(NOLOCK)
             ON rnw.NonWorkingDate = wd.WorkingDate
                AND rnw.ResourceId = c.ResourceId
    {(includeSysNonWorkingDays
		   ? string.Empty
		   : @"
           LEFT OUTER JOIN [WorkforcePlanning].SystemNonWorkingDaysDynamic rdnw WITH(NOLOCK)
             ON rdnw.NonWorkingDate = wd.WorkingDate
                AND rdnw.ResourceId = c.ResourceId
    ")}
    WHERE ((c.WeekendOn = 0x0
           AND rnw.ResourceId IS NULL)
            OR c.WeekendOn = 0x1)
    {(includeSysNonWorkingDays
		   ? string.Empty
		   : @"
            AND rdnw.ResourceId IS NULL 
    ")}
) tt
";
		}
	}
}
