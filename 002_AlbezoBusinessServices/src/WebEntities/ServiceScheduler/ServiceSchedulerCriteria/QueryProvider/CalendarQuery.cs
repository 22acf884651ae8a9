/*
 * Builds a resource calendar for the service scheduler inside one SQL batch that the criteria
 * executer joins after its setup block and the resources insert. The batch uses @UserId,
 * @DemandStartDate and @DemandEndDate without declaring them, so it only runs after a batch that
 * declares them. It also reads [~ServiceSchedulerResources], which must already be filled. It
 * writes availability rows to [~ServiceSchedulerCalendar], one row per covered day to
 * [~ServiceSchedulerCalendarDistribution], and then moves those day rows from local time using
 * each resource's offsets.
 */
namespace Albezo.BusinessServices.WebEntities.ServiceScheduler.ServiceSchedulerCriteria.QueryProvider
{
    /// <inheritdoc />
    public class CalendarQuery : IServiceSchedulerQuery
    {
        /// <summary>
        /// Resources with an empty TimeZone are skipped in every step. The label is chosen in
        /// order: non-working day, then inflexible (Flexible = 0), then flexible. Availability rows
        /// are taken for the user's own resource, or for every listed resource when the user has
        /// feature DOC, MOC or VOC, by role or directly. For a part day from 09:30 to 17:00, the
        /// start is the date plus 570 minutes, the end is the date plus 1020 minutes, and the
        /// effort is 450/60 = 7.5. A full day runs from midnight to the next midnight with 24. With
        /// an offset of 5.5, 330 minutes are added to the start, and the end stays the start plus
        /// the original duration.
        /// </summary>
        private const string InsertStatement = @"
DECLARE @CalendarNonworkingday NVARCHAR(255) = dbo.F_GetPageContent(68436, @Language, @ITD),
        @CalendarFlexible NVARCHAR(255) = dbo.F_GetPageContent(68437, @Language, @ITD),
        @CalendarInFlexible NVARCHAR(255) = dbo.F_GetPageContent(68438, @Language, @ITD);

DECLARE @ResourceTimeZomeDates TABLE (ResourceId UNIQUEIDENTIFIER, 
									  MinDate DATETIME,
									  MaxDate DATETIME);
DECLARE @ResourceDSTBreakdown TABLE (ResourceId UNIQUEIDENTIFIER, 
									 StartTime DATETIME,
									 EndTime DATETIME,
									 UTCOffset NUMERIC(4, 2));

INSERT INTO @ResourceTimeZomeDates
SELECT	r.ResourceId,
		DATEADD(HOUR, fs.Offset, @DemandStartDate),
		DATEADD(HOUR, fe.Offset, @DemandEndDate)
FROM [~ServiceSchedulerResources] r WITH (NOLOCK)
CROSS APPLY dbo.FT_UtcToLocalOffsets(r.TimeZone, @DemandStartDate, @DemandStartDate) fs 
CROSS APPLY dbo.FT_UtcToLocalOffsets(r.TimeZone, @DemandEndDate, @DemandEndDate) fe
WHERE	r.TimeZone != ''
	AND @DemandStartDate BETWEEN fs.UTCStartTime AND fs.UTCEndTime
	AND @DemandEndDate BETWEEN fe.UTCStartTime AND fe.UTCEndTime;

INSERT INTO [~ServiceSchedulerCalendar]
    (AvailabilityId, ResourceId, Description, Committed) 
SELECT  ra.AvailabilityId, 
        r.ResourceId, 
        CASE WHEN ra.NonWorkingDay = 0x01 THEN @CalendarNonworkingday
             WHEN ra.Flexible = 0x00 THEN @CalendarInFlexible
             ELSE @CalendarFlexible
        END,
		sc.[Committed]
FROM [~ServiceSchedulerResources] r WITH (NOLOCK)
INNER JOIN ResourceAvailability ra WITH (NOLOCK) ON r.ResourceId  = ra.ResourceId
INNER JOIN @ResourceTimeZomeDates td ON ra.ResourceId = td.ResourceId
INNER JOIN ScenarioCommittedStatus sc WITH (NOLOCK) ON sc.Type = 'CAL'
		AND CAST(ra.Flexible AS VARCHAR(1)) = sc.StatusCode
		AND sc.HistogramIncluded = 0x01
WHERE   r.TimeZone != ''
    AND (ra.ResourceAvailabilityDate <= td.MaxDate
		 AND ra.EndDate >= td.MinDate)
    AND ra.TaskId IS NULL
    AND (ra.ResourceId = @UserId
		 OR
		 EXISTS(SELECT ResourceId FROM vResRoleFeat WITH (NOLOCK) WHERE ResourceId = @UserId AND FeatureCode IN ('DOC', 'MOC', 'VOC'))
		 OR 
		 EXISTS(SELECT ResourceId FROM ResourceFeature WITH (NOLOCK) WHERE ResourceId = @UserId AND FeatureCode IN ('DOC', 'MOC', 'VOC'))
		 );

INSERT INTO [~ServiceSchedulerCalendarDistribution]
(Id, AvailabilityId, DemandDate, StartTime, EndTime, Effort)
SELECT  NewId(),
        c.AvailabilityId, 
        wd.WorkingDate,
		CASE WHEN ra.FullDay = 1 THEN wd.WorkingDate
			ELSE DATEADD(MINUTE, DATEPART(HOUR, ra.StartTime)*60 + DATEPART(MINUTE, ra.StartTime), wd.WorkingDate) 
		END,
		CASE WHEN ra.FullDay = 1 THEN DATEADD(DAY, 1, wd.WorkingDate) 
			ELSE DATEADD(MINUTE, DATEPART(HOUR, ra.EndTime)*60 + DATEPART(MINUTE, ra.EndTime), wd.WorkingDate) 
		END,
        CASE WHEN ra.FullDay = 1 THEN 24
			ELSE DATEDIFF(MINUTE, ra.StartTime, ra.EndTime)/60.0
		END
FROM [~ServiceSchedulerCalendar] c WITH (NOLOCK)
INNER JOIN ResourceAvailability ra WITH (NOLOCK) ON c.AvailabilityId  = ra.AvailabilityId
INNER JOIN @ResourceTimeZomeDates td ON ra.ResourceId = td.ResourceId
INNER JOIN WorkingDays wd WITH (NOLOCK) ON wd.WorkingDate BETWEEN ra.ResourceAvailabilityDate AND ra.EndDate
                AND (ra.WeekendOn = 0x1
                     OR NOT EXISTS (SELECT TOP 1 1
                                    FROM ResourceNonWorkingDays nwd WITH (NOLOCK)
                                    WHERE nwd.ResourceId = ra.ResourceId
                                            AND wd.WorkingDate = nwd.NonWorkingDate)
                    )
WHERE   (ra.ResourceAvailabilityDate <= td.MaxDate
		 AND ra.EndDate >= td.MinDate)
	AND wd.WorkingDate BETWEEN td.MinDate AND td.MaxDate
    AND ra.TaskId IS NULL;

WITH CTE (ResourceId, StartDate, EndDate)
	AS (SELECT c.ResourceId, MIN(dd.DemandDate), MAX(dd.DemandDate)
		FROM [~ServiceSchedulerCalendarDistribution] dd WITH (NOLOCK) 
		INNER JOIN [~ServiceSchedulerCalendar] c WITH (NOLOCK) 
			ON dd.AvailabilityId = c.AvailabilityId
		INNER JOIN @ResourceTimeZomeDates td ON c.ResourceId = td.ResourceId
		WHERE dd.DemandDate BETWEEN td.MinDate AND td.MaxDate
		GROUP BY c.ResourceId
	   )
INSERT INTO @ResourceDSTBreakdown
SELECT	ct.ResourceId,
		f.StartTime,
		f.EndTime,
		f.Offset
FROM [~ServiceSchedulerResources] r WITH (NOLOCK)
INNER JOIN CTE ct ON r.ResourceId = ct.ResourceId
CROSS APPLY dbo.FT_LocalToUtcOffsets(r.TimeZone, DATEADD(DAY, -1, ct.StartDate), DATEADD(DAY, 1, ct.EndDate)) f 
WHERE	r.TimeZone != '';

WITH CTE (Id, StartTime, Duration)
    AS (SELECT Id, 
			   DATEADD(MINUTE, r.UTCOffset*60, cd.StartTime),
               DATEDIFF(MINUTE, cd.StartTime, cd.EndTime)
        FROM [~ServiceSchedulerCalendarDistribution] cd WITH (NOLOCK)
		INNER JOIN [~ServiceSchedulerCalendar] c WITH (NOLOCK) ON c.AvailabilityId = cd.AvailabilityId
		INNER JOIN @ResourceDSTBreakdown r ON r.ResourceId  = c.ResourceId
		WHERE cd.StartTime BETWEEN r.StartTime AND r.EndTime
       ) 
UPDATE  cd
	SET StartTime = t.StartTime,
        EndTime = DATEADD(MINUTE, t.Duration, t.StartTime)
FROM [~ServiceSchedulerCalendarDistribution] cd WITH (NOLOCK)
INNER JOIN CTE t ON cd. Id = t.Id;";

        /// <inheritdoc />
        public string GetInsertQuery()
        {
            // Returns the same constant text on every call, so nothing changes between executions.
            return InsertStatement;
        }
    }
}
