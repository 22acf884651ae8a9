/*
 * Builds and runs the SQL batch that yields the non-working day data for one resource and project,
 * and maps its rows into a NonWorkingDayEntity. The id's association picks the script: project,
 * project with extra resources, demand criteria or service scheduler. Each script is assembled
 * from the constant templates below by replacing its $$...$$ markers and, where present, the {0}
 * slot. Every builder first splices in the feature-check block, which declares @VOCFeature,
 * @CalendarPCId, @SystemPCId and @NWDPCId; the later SELECTs need these to build descriptions.
 * When the header set has a row, GetById reads three result sets in fixed order: a header row,
 * per-resource mask/range/capacity rows, and dated entries. Add, update, delete and list reads all
 * throw NotSupportedException.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Linq;
using System.Transactions;
using Albezo.BusinessServices.WebEntities;
using Albezo.BusinessServices.WebEntities.NonWorkingDay;
using Albezo.CommonServices;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Dapper;

namespace Albezo.BusinessServices.Repositories.NonWorkingDay
{
    /// <summary>
    /// Repository methods for the <see cref="NonWorkingDayEntity"/>.
    /// </summary>
    public class NonWorkingDayRepository : WebEntityRepositoryBase<NonWorkingDayEntity, NonWorkingDayId, NonWorkingDayEntityFilter>
    {
        #region DemandCriteriaAssociatedNonWorkingDays

        private const string DemandCriteriaAssociatedNonWorkingDays =
            @"DECLARE @Today DATE, @NullId UNIQUEIDENTIFIER= '00000000-0000-0000-0000-000000000000', @PNDUnit CHAR(1), @EarliestDate DATE, @MinPlanStart DATE, @DemandFutureYears TINYINT, @DemandPastYears TINYINT, @ConversionToDay NUMERIC(5, 3), @NonWorkingDay TINYINT;
DECLARE @Resources TABLE
(ResourceId         UNIQUEIDENTIFIER,
 Capacity           NUMERIC(5, 3) DEFAULT 0,
 RestrictedResource BIT DEFAULT 0x0
);
DECLARE @Workgroups TABLE(WorkgroupId UNIQUEIDENTIFIER);

{0}

$$CHECKCALENDARENTRIESOFOTHERRESOURCES$$

SELECT @Today AS DateOffset,
       @ResourceId AS Id_ResourceId,
       @ProjectId AS Id_ProjectId;
SELECT @DemandPastYears = DemandPastYears,
       @DemandFutureYears = DemandFutureYears,
       @ConversionToDay = ConversionToDay,
       @NonWorkingDay = NonWorkingDay
FROM ServerSettings WITH (NOLOCK);
SET @EarliestDate = DATEADD(dd, -@DaysInPast, @Today);
IF @EarliestDate > @MinPlanStart
    SET @EarliestDate = @MinPlanStart;
IF @EarliestDate < DATEADD(yy, -@DemandPastYears, @Today)
    SET @EarliestDate = DATEADD(yy, -@DemandPastYears, @Today);
IF @ConversionToDay = 0
    SET @ConversionToDay = 8;
UPDATE @Resources
  SET
      Capacity = ft.HoursPerday * w.PercentAvailableWork / 100
FROM @Resources r
     INNER JOIN WorkgroupMember wm WITH (NOLOCK) ON r.ResourceId = wm.ResourceId
                                                    AND wm.Historical = 0x0
     INNER JOIN Workgroup w WITH (NOLOCK) ON w.WorkgroupId = wm.WorkgroupId
     CROSS APPLY FT_GetResourceCapacityPerDay(r.ResourceId, 0x1) ft;
IF @PNDUnit = 'D'
    BEGIN
        UPDATE @Resources
          SET
              Capacity = r.Capacity / tt.ConversionToDay
        FROM @Resources r
             CROSS APPLY
        (
            SELECT CASE
                       WHEN ISNULL(rp.ConversionToDay, 0) = 0
                       THEN CASE
                                WHEN ISNULL(wg.ConversionToDay, 0) = 0
                                THEN @ConversionToDay
                                ELSE wg.ConversionToDay
                            END
                       ELSE rp.ConversionToDay
                   END ConversionToDay
            FROM ResourcePayroll rp WITH (NOLOCK)
                 LEFT OUTER JOIN ResourceWorkgroup wm WITH (NOLOCK) ON wm.ResourceId = rp.ResourceId
                 LEFT OUTER JOIN Workgroup wg WITH (NOLOCK) ON wm.WorkgroupId = wg.WorkgroupId
                                                               AND wg.Deleted = 0x0
            WHERE r.ResourceId = rp.ResourceId
        ) tt;
    END;
SELECT rr.ResourceId AS ResourceId,
       nwd.NonWorkingDay AS NonWorkingDayMask,
       DATEDIFF(d, @Today,
                   CASE
                       WHEN rb.MinDate < @EarliestDate
                       THEN @EarliestDate
                       ELSE rb.MinDate
                   END) AS StartDate,
       DATEDIFF(d, @Today, rb.MaxDate) AS EndDate,
       rr.Capacity,
       rr.RestrictedResource
FROM @Resources rr
     INNER JOIN ResourceNonWorkingDaySettings nwd WITH (nolock) ON rr.ResourceId = nwd.ResourceId
     LEFT OUTER JOIN ResourceBoundaries rb WITH (nolock) ON rr.ResourceId = rb.ResourceId
UNION ALL
SELECT @NullId,
       @NonWorkingDay,
       DATEDIFF(d, @Today, @EarliestDate) AS StartDate,
       DATEDIFF(d, @Today, DATEADD(yy, @DemandFutureYears, @Today)) AS EndDate,
       0,
       0x0
UNION ALL
SELECT w.WorkgroupId,
       nwd.NonWorkingDay,
       DATEDIFF(d, @Today, @EarliestDate) StartDate,
       DATEDIFF(d, @Today, DATEADD(yy, @DemandFutureYears, @Today)) EndDate,
       0,
       0x0
FROM @Workgroups w
     INNER JOIN WorkgroupNonWorkingDaySettings nwd WITH (NOLOCK) ON w.WorkGroupId = nwd.WorkgroupId ORDER BY rr.ResourceId;
SELECT rr.ResourceId AS ResourceId,
       DATEDIFF(d, @Today, nwd.NonWorkingDate) AS NonWorkingDay,
       CASE WHEN nwd.IsCalendar = 0
            THEN CONCAT(@SystemPCId, ' ', nwd.[Description])
            ELSE CONCAT(@CalendarPCId, ' ', CASE WHEN @VOCFeature = 0x01 OR nwd.ResourceId = @ResourceId THEN nwd.[Description] ELSE @NWDPCId END)
       END [Description], 
       nwd.IsCalendar
FROM @Resources rr
     INNER JOIN Resources r WITH (nolock) ON rr.ResourceId = r.ResourceId
                                             AND r.Deleted = 0x0
     INNER JOIN ResourceNonWorkingDaysWithDescription nwd WITH (nolock) ON rr.ResourceId = nwd.ResourceId
                                                                       AND nwd.NonWorkingDate >= @EarliestDate
UNION ALL
SELECT w.WorkgroupId,
       DATEDIFF(d, @Today, nwd.NonWorkingDate) AS NonWorkingDay,
       CONCAT(@SystemPCId, ' ', nwd.[Description]) [Description], 
       0 IsCalendar
FROM @Workgroups w
     INNER JOIN WorkgroupNonWorkingDaysWithDescription nwd WITH (NOLOCK) ON w.WorkGroupId = nwd.WorkgroupId
                                                                        AND nwd.NonWorkingDate >= @EarliestDate 
ORDER BY ResourceId,
         NonWorkingDay,
         IsCalendar;";

        #endregion
        
        #region ProjectAssociatedNonWorkingDays

        /// <summary>
        /// WHERE clause spliced in for $$FEATUREFILTER$$, limiting the HasFeatures update to
        /// preferred resources that hold one of the $$FEATURES$$ codes, either directly in
        /// ResourceFeature or through vResRoleFeat. It begins with a newline. In the template the
        /// marker sits after "-- ", so that comment only covers the rest of the marker's own line,
        /// and the spliced WHERE clause runs.
        /// </summary>
        private const string FeatureFilter = @"
                -- feature code filter
			    WHERE re.PResourceId in (
				    select f.resourceid
				    from (
					    SELECT f.ResourceId,f.featurecode
					    FROM    ResourceFeature f WITH (NOLOCK) 
					    WHERE f.ResourceId = re.PResourceId
					    UNION
					    SELECT	f.ResourceId,f.featurecode
					    FROM	vResRoleFeat f (noexpand)
					    WHERE f.ResourceId = re.PResourceId
				    ) as f 
				    WHERE f.featurecode in ($$FEATURES$$)
			    )
        ";

        private const string ProjectAssociatedNonWorkingDays =
            @"
DECLARE @Today DATETIME, @WorkgroupId UNIQUEIDENTIFIER= '00000000-0000-0000-0000-000000000000', @ConversionToDay NUMERIC(5, 3), @PNDUnit CHAR(1), @NullId UNIQUEIDENTIFIER= '00000000-0000-0000-0000-000000000000';

$$CHECKCALENDARENTRIESOFOTHERRESOURCES$$;

SELECT @PNDUnit = PNDUnit, 
       @Today = OffsetDate
FROM [~PPWSettings] WITH(NOLOCK);
SELECT @Today AS DateOffset, 
       @ResourceId AS Id_ResourceId, 
       @ProjectId AS Id_ProjectId
FROM resources r WITH(NOLOCK), 
     project p WITH(NOLOCK)
WHERE r.resourceid = @resourceid
      AND p.projectid = @projectid;
IF(@@ROWCOUNT = 1)
    BEGIN
        CREATE TABLE #PreferredResources
        (PResourceId       UNIQUEIDENTIFIER, 
         WorkgroupId       UNIQUEIDENTIFIER, 
         GlobalWorkgroupId UNIQUEIDENTIFIER, 
         Capacity          NUMERIC(5, 3) DEFAULT 0, 
         NonWorkingDay     TINYINT DEFAULT 0, 
         Assigned          BIT DEFAULT 0x0, 
         HasFeatures       BIT DEFAULT 0x0
        );
        DECLARE @Resources TABLE
        (ResourceId         UNIQUEIDENTIFIER, 
         Capacity           NUMERIC(5, 3) DEFAULT 0, 
         RestrictedResource BIT DEFAULT 0x0, 
         PreferredResource  BIT DEFAULT 0x0, 
         WorkgroupId        UNIQUEIDENTIFIER
        );
        DECLARE @DependencyGroup TABLE(GroupId UNIQUEIDENTIFIER);
        DECLARE @Dependency TABLE
        (PredecessorId UNIQUEIDENTIFIER, 
         TaskId        UNIQUEIDENTIFIER
        );
        DECLARE @DependencyTask TABLE(TaskId UNIQUEIDENTIFIER);
        DECLARE @Workgroup TABLE
        (WorkGroupId UNIQUEIDENTIFIER, 
         ProjectId   UNIQUEIDENTIFIER
        );
        CREATE TABLE #NWD
        (ResourceId    UNIQUEIDENTIFIER, 
         NonWorkingDay INT, 
         [Description] NVARCHAR(MAX), 
         IsCalendar    INT
        );
        DECLARE @DemandPastDay DATE, @DemandFutureDay DATE, @ProjectMinDate DATE;
        SELECT @DemandPastDay = DATEADD(yy, -ss.DemandPastYears, @Today), 
               @DemandFutureDay = DATEADD(yy, ss.DemandFutureYears, @Today)
        FROM ServerSettings ss WITH(NOLOCK);
        SELECT @ProjectMinDate = DATEADD(mm, -1, MIN(tt.MinDate))
        FROM
        (
            SELECT p.PlannedStart MinDate
            FROM Project p WITH(NOLOCK)
            WHERE p.ProjectId = @ProjectId
            UNION ALL
            SELECT MIN(t.PlannedStart) MinDate
            FROM Tasks t WITH(NOLOCK)
            WHERE t.ProjectId = @ProjectId
                  AND t.Deleted = t.Draft
            UNION ALL
            SELECT MIN(CASE
                           WHEN ta.PlannedStart > ISNULL(ta.ForecastStart, ta.PlannedStart)
                           THEN ta.ForecastStart
                           ELSE ta.PlannedStart
                       END) MinDate
            FROM Tasks t WITH(NOLOCK)
                 INNER JOIN TaskAssignment ta WITH(NOLOCK) ON t.TaskId = ta.TaskId
                                                              AND t.Deleted = t.Draft
                                                              AND ta.Deleted = t.Deleted
            WHERE t.ProjectId = @ProjectId
            UNION ALL
            SELECT MIN(t.TimeDate) MinDate
            FROM Time t WITH(NOLOCK)
            WHERE t.Projectid = @ProjectId
        ) tt;
        IF @ProjectMinDate > @DemandPastDay  AND @ProjectMinDate <= @DemandFutureDay
            BEGIN
                SET @DemandPastDay = @ProjectMinDate;
        END;

        
       INSERT INTO @DependencyGroup(GroupId)
               SELECT DISTINCT 
                      tr.GroupId
               FROM TaskRelation tr WITH(NOLOCK)
               WHERE EXISTS
               (
                   SELECT TOP 1 1
                   FROM Tasks t WITH(NOLOCK)
                   WHERE t.ProjectId = @ProjectId
                         AND t.Deleted = t.Draft
                         AND t.TaskIdentity = tr.TaskIdentity
               );
        INSERT INTO @Dependency
        (PredecessorId, 
         TaskId
        )
               SELECT pt.ParentTaskId, 
                      t.TaskId
               FROM Tasks t WITH(NOLOCK)
                    INNER JOIN ProjectTaskDependencies pt WITH(NOLOCK) ON pt.TaskId = t.TaskId
                                                                          AND t.Deleted = t.Draft
                    INNER JOIN Tasks t2 WITH(NOLOCK) ON t2.TaskId = pt.ParentTaskId
                                                        AND t2.Deleted = t2.Draft
                    CROSS APPLY
               (
                   SELECT TaskIdentity
                   FROM TaskRelation tr WITH(NOLOCK)
                        INNER JOIN @DependencyGroup dg ON tr.GroupId = dg.GroupId
                   WHERE tr.TaskIdentity = t.TaskIdentity
               ) tt
               WHERE t.ProjectId <> @ProjectId
                     OR t2.TaskId <> @ProjectId;
        INSERT INTO @DependencyTask(TaskId)
               SELECT TaskId
               FROM @Dependency
               UNION
               SELECT PredecessorId
               FROM @Dependency;
        INSERT INTO @Workgroup
        (WorkGroupId, 
         ProjectId
        )
               SELECT e.AssociatedWorkgroup, 
                      p.ProjectId
               FROM Project p WITH(NOLOCK)
                    INNER JOIN Engagement e WITH(NOLOCK) ON p.EngagementId = e.EngagementId
                                                            AND e.Deleted = 0x0
               WHERE p.ProjectId = @ProjectId
               UNION
               SELECT e.AssociatedWorkgroup, 
                      p.ProjectId
               FROM @DependencyTask dp
                    INNER JOIN Tasks t WITH(NOLOCK) ON dp.TaskId = t.TaskId
                    INNER JOIN Project p WITH(NOLOCK) ON p.ProjectId = t.ProjectId
                    INNER JOIN Engagement e WITH(NOLOCK) ON p.EngagementId = e.EngagementId
                                                            AND e.Deleted = 0x0;
        INSERT INTO @Resources(ResourceId)
               SELECT ta.ResourceId
               FROM Tasks t WITH(NOLOCK)
                    INNER JOIN TaskAssignment ta WITH(NOLOCK) ON t.TaskId = ta.TaskId
               WHERE t.ProjectId = @ProjectId
                     AND t.Deleted = t.Draft
                     AND ta.Deleted = t.Deleted
               UNION
               SELECT ta.ResourceId
               FROM @DependencyTask dp
                    INNER JOIN Tasks t WITH(NOLOCK) ON dp.Taskid = t.TaskId
                    INNER JOIN TaskAssignment ta WITH(NOLOCK) ON ta.TaskId = t.TaskId
                                                                 AND ta.Deleted = t.Deleted; 
        UPDATE @Resources
          SET 
              Capacity = ft.HoursPerday * w.PercentAvailableWork / 100
        FROM @Resources r
             INNER JOIN WorkgroupMember wm WITH(NOLOCK) ON r.ResourceId = wm.ResourceId
                                                           AND wm.Historical = 0x0
             INNER JOIN Workgroup w WITH(NOLOCK) ON w.WorkgroupId = wm.WorkgroupId
             CROSS APPLY FT_GetResourceCapacityPerDay(r.ResourceId, 0x1) ft
        IF @PNDUnit <> 'H'
            BEGIN
                SELECT @ConversionToDay = CASE
                                              WHEN ConversionToDay = 0
                                              THEN 8
                                              ELSE ConversionToDay
                                          END
                FROM ServerSettings WITH(NOLOCK);
                UPDATE @Resources
                  SET 
                      Capacity = r.Capacity / tt.ConversionToDay
                FROM @Resources r
                     CROSS APPLY
                (
                    SELECT CASE
                               WHEN ISNULL(rp.ConversionToDay, 0) = 0
                               THEN CASE
                                        WHEN ISNULL(wg.ConversionToDay, 0) = 0
                                        THEN @ConversionToDay
                                        ELSE wg.ConversionToDay
                                    END
                               ELSE rp.ConversionToDay
                           END ConversionToDay
                    FROM ResourcePayroll rp WITH(NOLOCK)
                         LEFT OUTER JOIN ResourceWorkgroup wm WITH(NOLOCK) ON wm.ResourceId = rp.ResourceId
                         LEFT OUTER JOIN Workgroup wg WITH(NOLOCK) ON wm.WorkgroupId = wg.WorkgroupId
                                                                      AND wg.Deleted = 0x0
                    WHERE r.ResourceId = rp.ResourceId
                ) tt;
        END;

        UPDATE  @Resources  SET  WorkgroupId = wm.WorkgroupId
		FROM  @Resources r
		INNER JOIN WorkgroupMember wm WITH(NOLOCK) ON wm.ResourceId = r.ResourceId
                                                                 AND wm.Historical = 0x0
		UPDATE  @Resources  SET  WorkgroupId = rw.WorkgroupId
		FROM  @Resources r
		INNER JOIN ResourceWorkgroup rw WITH(NOLOCK) ON r.ResourceId = rw.ResourceId
		WHERE r.WorkgroupId  IS NULL
                                                     
        INSERT INTO #PreferredResources
        (PResourceId, 
         WorkgroupId, 
         GlobalWorkgroupId, 
         Capacity, 
         Assigned
        )
               SELECT r.ResourceId, 
                      w.WorkgroupId, 
                      w.GlobalWorkgroupId, 
                      r.Capacity, 
                      0x1
               FROM @Resources r
			   INNER JOIN   Workgroup w ON r.WorkgroupId= w.WorkgroupId  

        EXEC GetResourcesNonWorkingDaysSettings;
        UPDATE #PreferredResources
          SET 
              HasFeatures = 0x1
        FROM #PreferredResources re
		-- $$FEATUREFILTER$$
        
        SELECT pr.PResourceId AS ResourceId, 
               pr.NonWorkingDay AS NonWorkingDayMask, 
               DATEDIFF(d, @Today, rb.MinDate) AS StartDate, 
               DATEDIFF(d, @Today, rb.MaxDate) AS EndDate, 
               pr.Capacity, 
               CAST(0 AS BIT) RestrictedResource
        FROM #PreferredResources pr WITH(NOLOCK)
             LEFT OUTER JOIN ResourceBoundaries rb WITH(NOLOCK) ON pr.PResourceId = rb.ResourceId
        WHERE pr.HasFeatures = 0x1
              OR pr.Assigned = 0x1
        $$PROJECTNONWORKINGDAYMASK$$
        ORDER BY ResourceId;
        INSERT INTO #NWD
        (ResourceId, 
         NonWorkingDay, 
         [Description], 
         IsCalendar
        )
               SELECT pr.PResourceId AS ResourceId, 
                      DATEDIFF(d, @Today, nwd.NonWorkingDate) AS NonWorkingDay,
                      CASE
                          WHEN nwd.IsCalendar = 0
                          THEN CONCAT(@SystemPCId, ' ', nwd.[Description])
                          WHEN @VOCFeature = 0x01
                               OR nwd.ResourceId = @ResourceId
                          THEN CONCAT(@CalendarPCId, ' ', nwd.[Description])
                          ELSE CONCAT(@CalendarPCId, ' ', @NWDPCId)
                      END [Description], 
                      nwd.IsCalendar
               FROM #PreferredResources pr WITH(NOLOCK)
                    INNER JOIN ResourceNonWorkingDaysWithDescription nwd WITH(NOLOCK) ON pr.PResourceId = nwd.ResourceId
                    AND nwd.NonWorkingDate BETWEEN @DemandPastDay AND @DemandFutureDay
               WHERE(pr.HasFeatures = 0x1
                     OR pr.Assigned = 0x1)
               $$PROJECTNONWORKINGDAY$$;
        INSERT INTO #NWD
        (ResourceId, 
         NonWorkingDay, 
         [Description], 
         IsCalendar
        )
               SELECT pr.PResourceId, 
                      DATEDIFF(d, @Today, rd.NonWorkingDate), 
                      '', 
                      0x0
               FROM #PreferredResources pr WITH(NOLOCK)
                    INNER JOIN RD_NonWorkingDays rd WITH(NOLOCK) ON rd.EntityId = pr.PResourceId
                    AND rd.NonWorkingDate BETWEEN @DemandPastDay AND @DemandFutureDay
               WHERE(pr.HasFeatures = 0x1
                     OR pr.Assigned = 0x1)
                    AND (CASE
                             WHEN DATEPART(Dw, rd.NonWorkingDate) + @@DATEFIRST > 7
                             THEN POWER(2, DATEPART(Dw, rd.NonWorkingDate) + @@DATEFIRST - 8)
                             ELSE POWER(2, DATEPART(Dw, rd.NonWorkingDate) + @@DATEFIRST - 1)
                         END&pr.Nonworkingday = 0)
                    AND NOT EXISTS
               (
                   SELECT TOP 1 1
                   FROM #NWD nd
                   WHERE nd.ResourceId = pr.PResourceId
                         AND DATEDIFF(d, @Today, rd.NonWorkingDate) = nd.NonWorkingDay
               );
        SELECT ResourceId, 
               NonWorkingDay, 
               [Description], 
               IsCalendar
        FROM #NWD
        ORDER BY ResourceId, 
                 NonWorkingDay, 
                 IsCalendar;
        DROP TABLE #PreferredResources;
        DROP TABLE #NWD;
END;";
        private const string ProjectNonWorkingDay =
            @"
				UNION ALL
				
				SELECT  CASE  WHEN  w.ProjectId = @ProjectId  THEN @WorkgroupId  ELSE w.WorkGroupId END as ResourceId,  
                        datediff(d, @Today, nwd.NonWorkingDate) as NonWorkingDay,
                        CONCAT(@SystemPCId, ' ', nwd.[Description]) [Description], 
                        0 IsCalendar
				FROM  @Workgroup W 
				INNER JOIN WorkgroupNonWorkingDaysWithDescription nwd with (nolock) on w.WorkGroupId = nwd.WorkgroupId
                AND nwd.NonWorkingDate BETWEEN @DemandPastDay AND @DemandFutureDay
        ";

        private const string ProjectNonWorkingDayMask =
            @"          
                UNION ALL
                SELECT CASE  WHEN  w.ProjectId = @ProjectId  THEN @WorkgroupId  ELSE w.WorkGroupId END as ResourceId, nwd.NonWorkingDay as NonWorkingDayMask, datediff(d, @Today, s.MinDate) as StartDate, datediff(d, @Today, s.MaxDate) as EndDate, 0 Capacity, CAST(0 AS BIT) RestrictedResource
				FROM  @Workgroup W 
				inner join WorkgroupNonWorkingDaySettings nwd with (nolock) on w.WorkGroupId = nwd.WorkgroupId
				cross join (select top 1 dateadd(yy, -(isnull(ss.DemandPastYears, 0)), @Today) as MinDate, dateadd(yy, isnull(ss.DemandFutureYears, 0), @Today) as MaxDate from ServerSettings ss with (nolock)) s";
        #endregion

        #region SchedulingWorksheet
        private const string ProjectResourcesNonWorkingDays =
                        @"
DECLARE @Today DATETIME, @ConversionToDay NUMERIC(5, 3), @PNDUnit CHAR(1), @DemandPastDay DATE, @DemandFutureDay DATE, @ProjectMinDate DATE;

$$CHECKCALENDARENTRIESOFOTHERRESOURCES$$

SELECT  @PNDUnit = PNDUnit,
        @Today = OffsetDate
FROM    [~PPWSettings] WITH (NOLOCK);

SELECT @Today AS DateOffset;

DECLARE @Resources TABLE
    (ResourceId         UNIQUEIDENTIFIER,
     Capacity           NUMERIC(5, 3) DEFAULT 0,
     RestrictedResource BIT DEFAULT 0x0
    );
{0};

UPDATE @Resources
  SET 
      Capacity = ft.HoursPerday * w.PercentAvailableWork / 100
FROM @Resources r
     INNER JOIN WorkgroupMember wm WITH(NOLOCK) ON r.ResourceId = wm.ResourceId
                                                   AND wm.Historical = 0x0
     INNER JOIN Workgroup w WITH(NOLOCK) ON w.WorkgroupId = wm.WorkgroupId
     CROSS APPLY FT_GetResourceCapacityPerDay(r.ResourceId, 0x1) ft;
SELECT @DemandPastDay = DATEADD(yy, -ss.DemandPastYears, @Today), 
       @DemandFutureDay = DATEADD(yy, ss.DemandFutureYears, @Today), 
       @ConversionToDay = CASE
                              WHEN ConversionToDay = 0
                              THEN 8
                              ELSE ConversionToDay
                          END
FROM ServerSettings ss WITH(NOLOCK);
SELECT @ProjectMinDate = DATEADD(mm, -1, MIN(tt.MinDate))
FROM
(
    SELECT p.PlannedStart MinDate
    FROM Project p WITH(NOLOCK)
    WHERE p.ProjectId = @ProjectId
    UNION ALL
    SELECT MIN(t.PlannedStart) MinDate
    FROM Tasks t WITH(NOLOCK)
    WHERE t.ProjectId = @ProjectId
          AND t.Deleted = t.Draft
    UNION ALL
    SELECT MIN(CASE
                   WHEN ta.PlannedStart > ISNULL(ta.ForecastStart, ta.PlannedStart)
                   THEN ta.ForecastStart
                   ELSE ta.PlannedStart
               END) MinDate
    FROM Tasks t WITH(NOLOCK)
         INNER JOIN TaskAssignment ta WITH(NOLOCK) ON t.TaskId = ta.TaskId
                                                      AND t.Deleted = t.Draft
                                                      AND ta.Deleted = t.Deleted
    WHERE t.ProjectId = @ProjectId
    UNION ALL
    SELECT MIN(t.TimeDate) MinDate
    FROM Time t WITH(NOLOCK)
    WHERE t.Projectid = @ProjectId
) tt;
IF @ProjectMinDate > @DemandPastDay AND @ProjectMinDate  <= @DemandFutureDay
    BEGIN
        SET @DemandPastDay = @ProjectMinDate;
END;
IF @PNDUnit <> 'H'
    BEGIN
        UPDATE @Resources
          SET 
              Capacity = r.Capacity / tt.ConversionToDay
        FROM @Resources r
             CROSS APPLY
        (
            SELECT CASE
                       WHEN ISNULL(rp.ConversionToDay, 0) = 0
                       THEN CASE
                                WHEN ISNULL(wg.ConversionToDay, 0) = 0
                                THEN @ConversionToDay
                                ELSE wg.ConversionToDay
                            END
                       ELSE rp.ConversionToDay
                   END ConversionToDay
            FROM ResourcePayroll rp WITH(NOLOCK)
                 LEFT OUTER JOIN ResourceWorkgroup wm WITH(NOLOCK) ON wm.ResourceId = rp.ResourceId
                 LEFT OUTER JOIN Workgroup wg WITH(NOLOCK) ON wm.WorkgroupId = wg.WorkgroupId
                                                              AND wg.Deleted = 0x0
            WHERE r.ResourceId = rp.ResourceId
        ) tt;
END;
SELECT rr.ResourceId AS ResourceId, 
       nwd.NonWorkingDay AS NonWorkingDayMask, 
       DATEDIFF(d, @Today, rb.MinDate) AS StartDate, 
       DATEDIFF(d, @Today, rb.MaxDate) AS EndDate, 
       rr.Capacity, 
       CAST(0 AS BIT) AS RestrictedResource
FROM @Resources rr
     INNER JOIN ResourceNonWorkingDaySettings nwd WITH(NOLOCK) ON rr.ResourceId = nwd.ResourceId
     INNER JOIN Resources r WITH(NOLOCK) ON rr.ResourceId = r.ResourceId
                                            AND r.Deleted = 0x0
     LEFT OUTER JOIN ResourceBoundaries rb WITH(NOLOCK) ON rr.ResourceId = rb.ResourceId
ORDER BY ResourceId;
SELECT rr.ResourceId AS ResourceId, 
       DATEDIFF(d, @Today, nwd.NonWorkingDate) AS NonWorkingDay,
       CASE
           WHEN nwd.IsCalendar = 0
           THEN CONCAT(@SystemPCId, ' ', nwd.[Description])
           WHEN @VOCFeature = 0x01
                OR nwd.ResourceId = @ResourceId
           THEN CONCAT(@CalendarPCId, ' ', nwd.[Description])
           ELSE CONCAT(@CalendarPCId, ' ', @NWDPCId)
       END [Description]
FROM @Resources rr
     INNER JOIN ResourceNonWorkingDaysWithDescription nwd WITH(NOLOCK) ON rr.ResourceId = nwd.ResourceId
                                                                          AND nwd.NonWorkingDate BETWEEN @DemandPastDay AND @DemandFutureDay
ORDER BY ResourceId, 
         NonWorkingDay, 
         nwd.IsCalendar; ";
        #endregion

        #region ServiceSchedulerAssociatedNonWorkingDays

        private const string ServiceSchedulerAssociatedNonWorkingDays =
                            @"
DECLARE @Today DATE= GETDATE(), @UTCOffsetDate DATE, @StartPeriod DATE, @EndPeriod DATE;
DECLARE @Resources TABLE
(ResourceId         UNIQUEIDENTIFIER,
 NonWorkingDayMask  TINYINT,
 Capacity           NUMERIC(5, 3) DEFAULT 0,
 RestrictedResource BIT DEFAULT 0x0,
 MinDate            DATETIME,
 MaxDate            DATETIME,
 TimeZone           VARCHAR(4)
);
DECLARE @ResourceOffsetPeriods TABLE
(ResourceId UNIQUEIDENTIFIER,
 StartTime  DATETIME,
 EndTime    DATETIME,
 UTCOffset  INT
);

$$CHECKCALENDARENTRIESOFOTHERRESOURCES$$

SELECT @ResourceId AS Id_ResourceId,
       @ProjectId AS Id_ProjectId;

{0}

INSERT INTO @ResourceOffsetPeriods
(ResourceId,
 StartTime,
 EndTime,
 UTCOffset
)
       SELECT r.ResourceId,
              tt.StartTime,
              tt.EndTime,
              tt.Offset
       FROM @Resources r
            CROSS APPLY dbo.FT_LocalToUtcOffsets(r.TimeZone, DATEADD(dd, -1, r.MinDate), DATEADD(dd, 1, r.MaxDate)) tt;
WITH CTE (ResourceId, StartDate)
	AS (SELECT rr.ResourceId,
			   DATEADD(mi, rp.UTCOffset * 60, rr.MinDate)
		FROM @Resources rr
		INNER JOIN @ResourceOffsetPeriods rp ON rp.ResourceId = rr.ResourceId
                                             AND rr.MinDate BETWEEN rp.StartTime AND rp.EndTime
	   )
SELECT rr.ResourceId,
       rr.NonWorkingDayMask,
       DATEDIFF(mi, @UTCOffsetDate, t.StartDate) StartDate,
       DATEDIFF(mi, @UTCOffsetDate, DATEADD(mi, rp.UTCOffset * 60, rr.MaxDate)) EndDate,
       rr.Capacity,
       rr.RestrictedResource
FROM @Resources rr
INNER JOIN CTE t ON t.ResourceId = rr.ResourceId
INNER JOIN @ResourceOffsetPeriods rp ON rp.ResourceId = rr.ResourceId
                                             AND rr.MaxDate BETWEEN rp.StartTime AND rp.EndTime;
SELECT rr.ResourceId AS ResourceId,
	   DATEDIFF(mi, @UTCOffsetDate, DATEADD(mi, rp.UTCOffset * 60, nwd.NonWorkingDate)) AS NonWorkingDay,
       CASE WHEN nwd.IsCalendar = 0 THEN CONCAT(@SystemPCId, ' ', nwd.[Description])
			WHEN @VOCFeature = 0x01 OR nwd.ResourceId = @ResourceId THEN CONCAT(@CalendarPCId, ' ', nwd.[Description])
			ELSE CONCAT(@CalendarPCId, ' ', @NWDPCId)
	   END [Description]
FROM @Resources rr
     INNER JOIN ResourceNonWorkingDaysWithDescription nwd WITH (nolock) ON rr.ResourceId = nwd.ResourceId
     INNER JOIN @ResourceOffsetPeriods rp ON rp.ResourceId = rr.ResourceId
                                             AND nwd.NonWorkingDate BETWEEN rp.StartTime AND rp.EndTime
WHERE nwd.NonWorkingDate BETWEEN rr.MinDate AND rr.MaxDate
ORDER BY ResourceId,
         NonWorkingDay,
         nwd.IsCalendar;";
        #endregion

        /// <summary>
        /// SQL used to check whether the requesting resource has one of the calendar viewing features (DOC, MOC or VOC), directly or through a role.
        /// If so, descriptions of other resources' calendar entries are shown; otherwise those entries get a generic non-working day text.
        /// </summary>
        private const string CheckFeatureCalendarEntriesOfOtherResourcesQuery =
            @"
DECLARE @VOCFeature BIT = 0x00, @CalendarPCId NVARCHAR(1024), @SystemPCId NVARCHAR(1024), @NWDPCId NVARCHAR(1024);

SELECT @CalendarPCId = [dbo].[F_GetStringLookUp](@Language, 57419, @ITD);
SELECT @SystemPCId = [dbo].[F_GetStringLookUp](@Language, 57420, @ITD);
SELECT @NWDPCId = [dbo].[F_GetStringLookUp](@Language, 57421, @ITD);

IF EXISTS ( SELECT  TOP 1 1
			FROM   ResourceFeature WITH (NOLOCK)
			WHERE  FeatureCode IN ('DOC', 'MOC', 'VOC')
				AND ResourceID = @ResourceId
			UNION ALL
			SELECT TOP 1 1
			FROM   Resources R WITH (NOLOCK)
			INNER JOIN ResourceRole RR WITH (NOLOCK) ON R.ResourceID = RR.ResourceID
				AND R.ResourceID = @ResourceId
				AND R.Deleted = 0x0
            INNER JOIN RoleFeature RF WITH (NOLOCK) ON RR.RoleID = RF.RoleID
				AND RF.FeatureCode IN ('DOC', 'MOC', 'VOC'))
BEGIN
	SET @VOCFeature = 0x1;
END ";

        /// <summary>
        /// Non-working days are worked out per project, demand criteria or service scheduler id,
        /// so there is no list-level read; callers use GetById.
        /// </summary>
        public override IEnumerable<NonWorkingDayEntity> Get(NonWorkingDayEntityFilter filter = null)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// The entity is read only: it is built from the calendars, settings and workgroups.
        /// </summary>
        protected override RepositoryDbCommand GetAddCommand(NonWorkingDayEntity entity)
        {
            throw new NotSupportedException();
        }

        protected override RepositoryDbCommand GetDeleteCommand(NonWorkingDayEntity entity)
        {
            throw new NotSupportedException();
        }

        protected override RepositoryDbCommand GetUpdateCommand(NonWorkingDayEntity uncommitted, NonWorkingDayEntity committed = null)
        {
            throw new NotSupportedException();
        }

        public override IEnumerable<NonWorkingDayEntity> GetById(NonWorkingDayId[] ids, NonWorkingDayEntityFilter filter = null)
        {
            // The Select is deferred, so each id's query runs only when the result is enumerated,
            // and enumerating twice runs every query again. Ids whose query is empty or whose
            // header set has no row yield null and are filtered out.
            return ids.Select(id => GetById(id, filter)).Where(entity => entity != null);
        }

        private static NonWorkingDayEntity GetById(NonWorkingDayId id,
            NonWorkingDayEntityFilter filter = null)
        {
            // This comes from web config app settings key ResourceSchedulingWorksheet.PastWorkingDaysLimit - it sets the time in the past that Non-working entries can be pulled back from.
            var parameters = new
            {
                id.ResourceId,
                id.ProjectId,
                id.Language,
                id.ITD,

                DaysInPast = id.NonWorkingDayAssociation == NonWorkingDayAssociation.DemandCriteria
                    ? int.TryParse(ConfigurationManager.AppSettings["ResourceSchedulingWorksheet.PastWorkingDaysLimit"],
                        out var result) ? result : 90
                    : 0
            };
            // Only the demand-criteria builder returns null (when DemandCriteria is null). That
            // case ends here with a null entity and no database call.
            var query = GetNonWorkingDayQuery(id, filter);
            NonWorkingDayEntity nwd = null;
            if (string.IsNullOrEmpty(query))
            {
                return nwd;
            }

            // The scope is opened with TransactionScopeOption.Suppress, so the connection and its
            // reads run outside any ambient transaction of the caller.
            using (ConnectionFactory.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
            using (var connection = ConnectionFactory.GetConnection())
            using (var multi = connection.QueryMultiple(query, parameters))
            {
                // The first result set is the script's header row; SingleOrDefault throws if it
                // ever has more than one row. It is empty when the project script's existence
                // check fails, and the remaining sets are then never read.
                var anonymousType = multi.Read().SingleOrDefault();
                if (anonymousType == null)
                {
                    return null;
                }

                // MapDynamic fills the entity from the header columns the script selected, such as
                // DateOffset, Id_ResourceId and Id_ProjectId. The two reads below must follow the
                // order in which the script emits its row-returning SELECTs. Any new SELECT that
                // returns rows, including one in the spliced feature-check block, would shift
                // them.
                nwd = AutoMapper.MapDynamic<NonWorkingDayEntity>(anonymousType);
                // Second result set: one row per resource or workgroup, with its weekday mask,
                // start and end offsets, capacity and restricted flag. ToList materializes the
                // reader, since ForEach is a List method.
                multi.Read<ResourceNonWorkingDayMask>()
                    .ToList()
                    .ForEach(
                        x => nwd.AddResource(x.ResourceId, x.NonWorkingDayMask, x.StartDate, x.EndDate, x.Capacity, x.RestrictedResource));
                // Third result set: one row per dated entry, with its offset and prefixed
                // description. The IsCalendar column that some scripts return is used only for
                // ordering and is not passed on.
                multi.Read<ResourceNonWorkingDay>().ToList().ForEach(x => nwd.AddNonWorkingDate(x.ResourceId, x.NonWorkingDay, x.Description));
            }

            return nwd;
        }

        /// <summary>
        /// Returns null when the id has no DemandCriteria. Otherwise it returns the demand template
        /// with the feature block spliced in and its {0} slot filled.
        /// </summary>
        private static string GetDemandCriteriaAssociatedNonWorkingDaysQuery(NonWorkingDayId id)
        {
            if (id.DemandCriteria == null)
            {
                return null;
            }

            // The {0} block reads @Today and @PNDUnit from [~RSWSettings]. Resources come from
            // [~DemandResources] with their restricted flag, plus resources from
            // [~RSWDependencyAssignments] that are not already there, flagged unrestricted.
            // Workgroups come from [~RSWDependencyTasks]. @MinPlanStart falls back to @Today when
            // there are no demand items. The block is passed through ParseQueryForTempDb with the
            // resource id and ResourceDemandItem.
            return string.Format(DemandCriteriaAssociatedNonWorkingDays.Replace("$$CHECKCALENDARENTRIESOFOTHERRESOURCES$$", CheckFeatureCalendarEntriesOfOtherResourcesQuery),
                @"
SELECT @Today = OffsetDate,
       @PNDUnit = PNDUnit
FROM [~RSWSettings] WITH (NOLOCK);

INSERT INTO @Resources
(ResourceId,
 RestrictedResource
)
       SELECT DISTINCT
              ResourceId,
              RestrictedResource
       FROM [~DemandResources] rr WITH (NOLOCK)
       UNION ALL
       SELECT DISTINCT
              ResourceId,
              0x0
       FROM [~RSWDependencyAssignments] rd WITH (NOLOCK)
       WHERE NOT EXISTS
       (
           SELECT TOP 1 1
           FROM [~DemandResources] rr WITH (NOLOCK)
           WHERE rr.ResourceId = rd.ResourceId
       );

INSERT INTO @Workgroups(WorkgroupId)
       SELECT DISTINCT
              WorkgroupId
       FROM [~RSWDependencyTasks] WITH (NOLOCK);
SELECT @MinPlanStart = ISNULL(MIN(Item_PlannedStart), @Today)
FROM [~ResourceDemandItems] WITH (NOLOCK);
".ParseQueryForTempDb(id.ResourceId, AlbezoEntity.ResourceDemandItem));
        }

        /// <summary>
        /// Unlike the demand-criteria builder, this one has no null case, so service-scheduler ids
        /// always run a query.
        /// </summary>
        private static string GetServiceSchedulerAssociatedNonWorkingDaysQuery(NonWorkingDayId id)
        {
            // The {0} block takes @UTCOffsetDate from the scheduler settings and the period from
            // server settings around today's date. MinDate is the later of the period start and
            // the resource boundary, and MaxDate the earlier of the period end and the boundary. A
            // missing boundary makes the CASE comparison unknown, so the period value is used.
            // Resources with an empty time zone, no current WorkgroupMember row or no non-working
            // settings row are left out.
            return string.Format(ServiceSchedulerAssociatedNonWorkingDays.Replace("$$CHECKCALENDARENTRIESOFOTHERRESOURCES$$", CheckFeatureCalendarEntriesOfOtherResourcesQuery),
                @"SELECT @UTCOffsetDate = [UTCOffsetDate]
FROM [~ServiceSchedulerSettings] WITH (NOLOCK);
SELECT @StartPeriod = DATEADD(yy, -DemandPastYears, @Today),
       @EndPeriod = DATEADD(yy, DemandFutureYears, @Today)
FROM ServerSettings WITH (NOLOCK);
INSERT INTO @Resources
(ResourceId,
 NonWorkingDayMask,
 Capacity,
 RestrictedResource,
 MinDate,
 MaxDate,
 TimeZone
)
       SELECT r.ResourceId,
              nwd.NonWorkingDay,
              ft.HoursPerday * w.PercentAvailableWork / 100,
              CAST(0 AS BIT),
              CASE
                  WHEN @StartPeriod < rb.MinDate
                  THEN rb.MinDate
                  ELSE @StartPeriod
              END,
              CASE
                  WHEN @EndPeriod > rb.MaxDate
                  THEN rb.MaxDate
                  ELSE @EndPeriod
              END,
              r.TimeZone
       FROM [~ServiceSchedulerResources] r WITH (NOLOCK)
            INNER JOIN WorkgroupMember wm WITH (NOLOCK) ON LEN(r.TimeZone) > 0
                                                           AND r.ResourceId = wm.ResourceId
                                                           AND wm.Historical = 0x0
            INNER JOIN Workgroup w WITH (NOLOCK) ON w.WorkgroupId = wm.WorkgroupId
            INNER JOIN ResourceNonWorkingDaySettings nwd WITH (nolock) ON r.ResourceId = nwd.ResourceId
            LEFT OUTER JOIN ResourceBoundaries rb WITH (nolock) ON r.ResourceId = rb.ResourceId
            CROSS APPLY FT_GetResourceCapacityPerDay(r.ResourceId, 0x1) ft;".ParseQueryForTempDb(id.ResourceId, AlbezoEntity.ServiceScheduler));
        }

        private static string GetNonWorkingDayQuery(NonWorkingDayId id, NonWorkingDayEntityFilter filter)
        {
            switch (id.NonWorkingDayAssociation)
            {
                case NonWorkingDayAssociation.Project:
                    // A non-null AdditionalResourceIds, even an empty one, selects the
                    // scheduling-worksheet script instead of the full project script.
                    if (id.AdditionalResourceIds != null)
                        return GetProjectResourcesNonWorkingDaysQuery(id);

                    return GetProjectAssociatedNonWorkingDaysQuery(id, filter);

                case NonWorkingDayAssociation.DemandCriteria:
                    return GetDemandCriteriaAssociatedNonWorkingDaysQuery(id);

                case NonWorkingDayAssociation.ServiceScheduler:
                    return GetServiceSchedulerAssociatedNonWorkingDaysQuery(id);

                default:
                    // An association value without a case here throws ArgumentOutOfRangeException
                    // rather than returning null.
                    throw new ArgumentOutOfRangeException();
            }
        }

        /// <summary>
        /// Assembles the project script. The workgroup unions are included only for a real project,
        /// and the feature filter only when a filter is given. The result is passed through
        /// ParseQueryForTempDb with the resource and project ids.
        /// </summary>
        private static string GetProjectAssociatedNonWorkingDaysQuery(NonWorkingDayId id, NonWorkingDayEntityFilter filter)
        {
            var query = ProjectAssociatedNonWorkingDays.Replace("$$CHECKCALENDARENTRIESOFOTHERRESOURCES$$", CheckFeatureCalendarEntriesOfOtherResourcesQuery);

            // With Guid.Empty as the project id, both workgroup markers are removed, so only the
            // resources' own masks and dated entries are returned.
            if (id.ProjectId == Guid.Empty)
            {
                query = query
                    .Replace("$$PROJECTNONWORKINGDAYMASK$$", "")
                    .Replace("$$PROJECTNONWORKINGDAY$$", "");
            }
            else
            {
                query = query
                    .Replace("$$PROJECTNONWORKINGDAYMASK$$", ProjectNonWorkingDayMask)
                    .Replace("$$PROJECTNONWORKINGDAY$$", ProjectNonWorkingDay);
            }

            // With no filter, $$FEATUREFILTER$$ stays inside the SQL line comment. The HasFeatures
            // UPDATE then has no WHERE clause and marks every row in #PreferredResources.
            if (filter == null)
                return query.ParseQueryForTempDb(id.ResourceId, id.ProjectId);

            // Each feature is converted to a string, its single quotes are doubled, and it is
            // wrapped in quotes. For example O'K becomes 'O''K', and two features join as 'A','B'
            // for the IN list.
            var featureList = filter.Features
                .Cast<object>()
                .Select(f => string.Format("'{0}'", Convert.ToString(f).Replace("'", "''")))
                .ToList();

            // The feature list is placed into FeatureFilter first, and that text then replaces the
            // marker in the project script.
            query = query.Replace("$$FEATUREFILTER$$", FeatureFilter.Replace("$$FEATURES$$", string.Join(",", featureList)));

            return query.ParseQueryForTempDb(id.ResourceId, id.ProjectId);
        }

        /// <summary>
        /// Builds the worksheet script for an explicit set of resource ids. It leaves the {0} slot
        /// blank when the list yields no values.
        /// </summary>
        private static string GetProjectResourcesNonWorkingDaysQuery(NonWorkingDayId id)
        {
            var vals = new List<string>();

            foreach (var additionalResourceId in id.AdditionalResourceIds)
            {
                // Each id's string form becomes one row constructor, e.g. ('id'), for the VALUES
                // list built below.
                vals.Add(string.Format(@"('{0}')", additionalResourceId));
            }

            // for some reason empty lists are serialized as "", so don't write the query if the list is empty
            if (!vals.Any())
            {
                // With no values, {0} becomes empty and @Resources stays empty. The batch then
                // returns the DateOffset header and two empty result sets.
                var queryWithNoValues = string.Format(
                    ProjectResourcesNonWorkingDays.Replace("$$CHECKCALENDARENTRIESOFOTHERRESOURCES$$", CheckFeatureCalendarEntriesOfOtherResourcesQuery),
                    string.Empty);

                return queryWithNoValues.ParseQueryForTempDb(id.ResourceId, id.ProjectId);
            }
            // Two ids produce "INSERT INTO @Resources(ResourceId) VALUES ('a'), ('b') ", followed
            // by the template's semicolon.
            var queryWithValues = string.Format(
                ProjectResourcesNonWorkingDays.Replace("$$CHECKCALENDARENTRIESOFOTHERRESOURCES$$", CheckFeatureCalendarEntriesOfOtherResourcesQuery),
                "INSERT INTO @Resources(ResourceId) VALUES " + string.Join(", ", vals) + " ");

            return queryWithValues.ParseQueryForTempDb(id.ResourceId, id.ProjectId);
        }
    }
}
