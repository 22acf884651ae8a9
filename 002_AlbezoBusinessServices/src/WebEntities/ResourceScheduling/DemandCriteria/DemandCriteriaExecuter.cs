/*
 * Builds one large T-SQL batch that fills the demand worksheet work tables for a set of demand
 * criteria and the resource given by ResourceId, then runs it with a single ExecuteScalar call.
 * ExecuteCriteria copies the arguments into instance fields. GenerateQueries then appends SQL
 * fragments to _queries in a fixed order, and PopulateEnvironment joins and executes them, storing
 * the returned demand item count on the criteria. The fragments depend on each other through table
 * variables, a temp table and variables declared earlier in the same batch, so both their order
 * and their presence in one batch are required. The first fragment can end the batch early when
 * the stored worksheet settings already match the request, unless execution is forced.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Transactions;
using Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandCriteria.QueryProviders;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.CommonServices.Shared.Workgroup;
using Albezo.WebApi.Models.ResourceScheduling;
using Dapper;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandCriteria
{
    /// <summary>
    /// For executing criteria.
    /// </summary>
    public class DemandCriteriaExecuter : IDemandCriteriaExecuter
    {
        #region Query Constants
        /// <summary>
        /// Accessible resources table expression query.
        /// </summary>
        private const string AccessibleResourceTableExpressionQuery = @"
DECLARE @WorkgroupCriteria TABLE(Id UNIQUEIDENTIFIER);
DECLARE @ResourceCriteria TABLE(Id UNIQUEIDENTIFIER);
DECLARE @FunctionCriteria TABLE(Id UNIQUEIDENTIFIER);
DECLARE @LocationCriteria TABLE(Id UNIQUEIDENTIFIER);
DECLARE @CostCenterCriteria TABLE (Id UNIQUEIDENTIFIER);
DECLARE @AccessibleWorkgroups TABLE(WorkgroupId UNIQUEIDENTIFIER);

{0}
{1}
{2}
{3}
{4}

INSERT INTO @AccessibleWorkgroups
       SELECT WorkgroupId
       FROM FT_GetResManagersWorkGroups(@ResourceId);


DECLARE @workgroupCTE TABLE(WorkgroupId UNIQUEIDENTIFIER);
DECLARE @PosibleResources TABLE(ResourceId UNIQUEIDENTIFIER);
INSERT INTO @workgroupCTE(WorkgroupId)
       SELECT a.WorkgroupId
       FROM @AccessibleWorkgroups a
            INNER JOIN @WorkgroupCriteria wc ON wc.Id = a.WorkgroupId
{5};

INSERT INTO @PosibleResources(ResourceId)
       SELECT pr.ResourceId
       FROM
       (
           SELECT wm.ResourceId
           FROM @ResourceCriteria rc
                INNER JOIN Resources r ON rc.Id = r.ResourceId
                                          AND r.Deleted = 0x00
                INNER JOIN WorkgroupMember wm WITH(NOLOCK) ON r.ResourceId = wm.ResourceId
                                                              AND wm.Historical = 0x00
                INNER JOIN @AccessibleWorkgroups aw ON wm.WorkgroupId = aw.WorkgroupId
           UNION
           --Resources (Indirect via workgroup)
           SELECT wm.ResourceId
           FROM @workgroupCTE t
                INNER JOIN WorkgroupMember wm WITH(NOLOCK) ON t.WorkgroupId = wm.WorkgroupId
                                                              AND wm.Historical = 0x00
                INNER JOIN Resources r ON wm.ResourceId = r.ResourceId
                                          AND r.Deleted = 0x0
       ) pr
{6};
";

        /// <summary>
        /// Accessible items table expression query.
        /// </summary>
        private const string AccessibleItemTableExpressionQuery = @"
DECLARE @CustomerCriteria TABLE (Id UNIQUEIDENTIFIER);
DECLARE @ProjectCriteria TABLE (Id UNIQUEIDENTIFIER);
{0}{1}
";

        /// <summary>
        /// Filter on all functions of a resource.
        /// </summary>
        private const string AllFunctionsFilter = @"EXISTS
(
    SELECT TOP 1 1
    FROM @FunctionCriteria fc
         INNER JOIN ResourceFunction rf WITH (NOLOCK) ON rf.ResourceId = pr.ResourceId
                                                         AND rf.FunctionId = fc.Id
)";

        /// <summary>
        /// Filter on resource availability.
        /// </summary>
        private const string AvailabilityFilter = @"
IF LEN(@AvailabilityType) > 0
   AND (@AvailabilityLowerLimit IS NOT NULL
        OR @AvailabilityUpperLimit IS NOT NULL)
    BEGIN
        DECLARE @Resources TABLE
        (ResourceId           UNIQUEIDENTIFIER, 
         WorkingDays          INT DEFAULT 0, 
         Capacity             NUMERIC(12, 5) DEFAULT 0, 
         Effort               NUMERIC(12, 5) DEFAULT 0, 
         ResourceAvailability NUMERIC(12, 5) DEFAULT 0, 
         Filtered             BIT DEFAULT 0x0
        );
        DECLARE @ConversionToDay NUMERIC(5, 3)=
        (
            SELECT CASE
                       WHEN ConversionToDay = 0
                       THEN 8
                       ELSE ConversionToDay
                   END
            FROM ServerSettings WITH(NOLOCK)
        );
        INSERT INTO @Resources
        (ResourceId, 
         Capacity
        )
               SELECT rr.ResourceId, 
                      (rh.HoursPerDay * wg.PercentAvailableWork) / 100.00
               FROM [~DemandResources] rr WITH(NOLOCK)
                    INNER JOIN ResourceWorkgroup wm WITH(NOLOCK) ON wm.ResourceId = rr.ResourceId
                    INNER JOIN Workgroup wg WITH(NOLOCK) ON wg.WorkgroupId = wm.WorkgroupId
                    CROSS APPLY dbo.FT_GetResourceCapacityPerDay(rr.ResourceId, 0x0) rh;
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
                    FROM ResourcePayroll rp WITH(NOLOCK)
                         LEFT OUTER JOIN ResourceWorkgroup wm WITH(NOLOCK) ON wm.ResourceId = rp.ResourceId
                         LEFT OUTER JOIN Workgroup wg WITH(NOLOCK) ON wm.WorkgroupId = wg.WorkgroupId
                                                                      AND wg.Deleted = 0x0
                    WHERE r.ResourceId = rp.ResourceId
                ) tt;
        END;
        UPDATE @Resources
          SET 
              WorkingDays = ISNULL(tt.WorkingDays, 0)
        FROM @Resources r
             CROSS APPLY
        (
            SELECT COUNT(1) WorkingDays
            FROM ResourceWorkingDays rwd WITH(NOLOCK)
            WHERE rwd.ResourceId = r.ResourceId
                  AND rwd.WorkingDate BETWEEN @StartDate AND @FinishDate
        ) tt;
        IF @AvailabilityType = 'B' -- by Billable  Utilization
            BEGIN
                UPDATE @Resources
                  SET 
                      Effort = ISNULL(tt.Effort, 0)
                FROM @Resources rr
                     CROSS APPLY
                (
                    SELECT SUM(CASE
                                   WHEN(rdi.EntityType = 'PRJ'
                                        AND rdi.Task_Billable = 0x1)
                                       OR (rdi.EntityType <> 'PRJ'
                                           AND rdi.Entity_Billable = 0x1)
                                   THEN rdd.Effort
                                   ELSE 0
                               END) Effort
                    FROM [~ResourceDemandItems] rdi WITH(NOLOCK)
                         INNER JOIN [~ResourceDemandDailyDistribution] rdd WITH(NOLOCK) ON rdi.Item_Name_Id = rdd.EntityId
                                                                                           AND rdd.DemandDate BETWEEN @StartDate AND @FinishDate
                    WHERE rr.ResourceId = rdi.Resource_Name_Id
                ) tt;
        END;
            ELSE
            BEGIN
                UPDATE @Resources
                  SET 
                      Effort = ISNULL(tt.Effort, 0)
                FROM @Resources rr
                     CROSS APPLY
                (
                    SELECT SUM(rdd.Effort) Effort
                    FROM [~ResourceDemandItems] rdi WITH(NOLOCK)
                         INNER JOIN [~ResourceDemandDailyDistribution] rdd WITH(NOLOCK) ON rdi.Item_Name_Id = rdd.EntityId
                                                                                           AND rdd.DemandDate BETWEEN @StartDate AND @FinishDate
                    WHERE rr.ResourceId = rdi.Resource_Name_Id
                ) tt;
        END;
        IF ISNULL(@AvailabilityType, 'A') = 'A' -- by Availability
            BEGIN
                UPDATE @Resources
                  SET 
                      ResourceAvailability = Capacity * WorkingDays - Effort;
        END;
            ELSE
            BEGIN
                UPDATE @Resources
                  SET 
                      ResourceAvailability = CASE
                                                 WHEN(Capacity * WorkingDays) > 0
                                                 THEN(Effort * 100) / (Capacity * WorkingDays)
                                                 WHEN Effort > 0
                                                 THEN 999
                                                 ELSE 0
                                             END;
        END;
        IF @AvailabilityLowerLimit IS NOT NULL
            BEGIN
                UPDATE @Resources
                  SET 
                      Filtered = 0x1
                WHERE ResourceAvailability <= @AvailabilityLowerLimit / CASE
                                                                            WHEN @PNDUnit = 'H'
                                                                                 OR @AvailabilityType <> 'A'
                                                                            THEN 1
                                                                            ELSE @ConversionToDay
                                                                        END;
        END;
        IF @AvailabilityUpperLimit IS NOT NULL
            BEGIN
                UPDATE @Resources
                  SET 
                      Filtered = 0x1
                WHERE ResourceAvailability >= @AvailabilityUpperLimit / CASE
                                                                            WHEN @PNDUnit = 'H'
                                                                                 OR @AvailabilityType <> 'A'
                                                                            THEN 1
                                                                            ELSE @ConversionToDay
                                                                        END;
        END;
        DELETE [~ResourceDemandDailyDistribution]
        FROM [~ResourceDemandDailyDistribution] rdd WITH(NOLOCK)
             INNER JOIN [~ResourceDemandItems] rdi WITH(NOLOCK) ON rdi.Item_Name_Id = rdd.EntityId
             INNER JOIN @Resources rr ON rr.ResourceId = rdi.Resource_Name_Id
        WHERE rr.Filtered = 0x1;
        DELETE [~ResourceDemandItems]
        FROM [~ResourceDemandItems] rdi WITH(NOLOCK)
             INNER JOIN @Resources rr ON rr.ResourceId = rdi.Resource_Name_Id
        WHERE rr.Filtered = 0x1;
        DELETE [~DemandResources]
        FROM [~DemandResources] dr WITH(NOLOCK)
             INNER JOIN @Resources rr ON rr.ResourceId = dr.ResourceId
        WHERE rr.Filtered = 0x1;
END;";

        /// <summary>
        /// Daily distribution query.
        /// </summary>
        private const string DailyDistributionQuery = @"

        INSERT INTO [~ResourceDemandDailyDistribution]
(EntityId,
 DemandDate,
 Effort
)
       SELECT pr.Item_Name_ID,
              pd.DemandDate,
              CASE @PNDUnit
                  WHEN 'H'
                  THEN pd.DemandHours
                  ELSE CASE
                           WHEN pr.ConversionToDay = 0
                           THEN 0
                           ELSE pd.DemandHours / pr.ConversionToDay
                       END
              END
       FROM [~ResourceDemandItems] pr WITH (NOLOCK)
            CROSS APPLY
       (
           SELECT MAX(ID) ID
           FROM DemandProjectedResources dp WITH (NOLOCK)
           WHERE dp.ProjectedResourceId = pr.Item_Name_ID
       ) tt
            INNER JOIN ProjectedResourcesDailyDistribution pd WITH (NOLOCK) ON tt.ID = pd.ID
       WHERE pr.EntityType = 'ENG'
       UNION ALL
       SELECT s.Item_Name_ID,
              sd.DemandDate,
              CASE @PNDUnit
                  WHEN 'H'
                  THEN sd.DemandHours
                  ELSE CASE
                           WHEN s.ConversionToDay = 0
                           THEN 0
                           ELSE sd.DemandHours / s.ConversionToDay
                       END
              END
       FROM [~ResourceDemandItems] s WITH (NOLOCK)
            CROSS APPLY
       (
           SELECT MAX(ID) ID
           FROM DemandServices ds WITH (NOLOCK)
           WHERE ds.ServiceId = s.Item_Name_ID
       ) tt
            INNER JOIN ServicesDailyDistribution sd WITH (NOLOCK) ON tt.ID = sd.ID
       WHERE s.EntityType = 'OPP'
       UNION ALL
       SELECT ta.Item_Name_ID, 
       da.DemandDate,
       CASE @PNDUnit
           WHEN 'H'
           THEN da.DemandHours
           ELSE CASE
                    WHEN ta.ConversionToDay = 0
                    THEN 0
                    ELSE da.DemandHours / ta.ConversionToDay
                END
       END
       FROM [~ResourceDemandItems] ta WITH(NOLOCK)
                INNER JOIN #Assignment a ON a.TaskAssignmentId = ta.Item_Name_ID
                INNER JOIN DailyDistribution da WITH(NOLOCK) ON a.ID = da.ID
       WHERE ta.EntityType = 'PRJ'
       UNION ALL
       SELECT rd.Item_Name_ID,
              rda.DemandDate,
              CASE @PNDUnit
                  WHEN 'H'
                  THEN rda.DemandHours
                  ELSE CASE
                           WHEN rd.ConversionToDay = 0
                           THEN 0
                           ELSE rda.DemandHours / rd.ConversionToDay
                       END
              END
       FROM [~ResourceDemandItems] rd WITH (NOLOCK)
            CROSS APPLY
       (
           SELECT MAX(ID) ID
           FROM DemandRequestItems dr WITH (NOLOCK)
           WHERE dr.RequestDemandId = rd.Item_Name_ID
       ) tt
            INNER JOIN RequestDemandDailyDistribution rda WITH (NOLOCK) ON tt.ID = rda.ID
       WHERE rd.EntityType = 'REQ'
       UNION ALL
      SELECT pt.Item_Name_ID,
       pda.DemandDate,
       CASE @PNDUnit
           WHEN 'H'
           THEN pda.DemandHours
           ELSE CASE
                    WHEN pt.ConversionToDay = 0
                    THEN 0
                    ELSE pda.DemandHours / pt.ConversionToDay
                END
       END
FROM [~ResourceDemandItems] pt
     CROSS APPLY
(
    SELECT MAX(ID) ID
    FROM DemandProjectTeams dp WITH (NOLOCK)
    WHERE dp.ProjectTeamId = pt.Item_Name_ID
) tt
     INNER JOIN ProjectTeamsDailyDistribution pda WITH (NOLOCK) ON tt.ID = pda.ID
WHERE pt.EntityType = 'PRT'
UNION ALL
SELECT c.Item_Name_ID,
       wd.WorkingDate,
       CASE @PNDUnit
           WHEN 'H'
           THEN CASE
                    WHEN ra.FullDay = 0
                    THEN(CAST(ISNULL(DATEDIFF(ss, ra.StartTime, ra.endTime), 0) AS DECIMAL) / 3600)
                    ELSE c.ConversionToDay
                END
           ELSE CASE
                    WHEN c.ConversionToDay = 0
                    THEN 0
                    ELSE CASE
                             WHEN ra.FullDay = 0
                             THEN(CAST(ISNULL(DATEDIFF(ss, ra.StartTime, ra.endTime), 0) AS DECIMAL) / 3600)
                             ELSE c.ConversionToDay
                         END / c.ConversionToDay
                END
       END
FROM [~ResourceDemandItems] c WITH (NOLOCK)
     INNER JOIN ResourceAvailability ra WITH (NOLOCK) ON c.Item_Name_ID = ra.AvailabilityId
     INNER JOIN WorkingDays wd WITH (NOLOCK) ON wd.WorkingDate BETWEEN c.Item_PlannedStart AND c.Item_PlannedFinish
                                                AND (ra.WeekendOn = 0x1
                                                     OR NOT EXISTS
                                                    (
                                                        SELECT TOP 1 1
                                                        FROM ResourceNonWorkingDays nwd WITH (NOLOCK)
                                                        WHERE nwd.ResourceId = ra.ResourceId
                                                              AND wd.WorkingDate = nwd.NonWorkingDate
                                                    ))
WHERE c.EntityType = 'CAL' ORDER BY pr.Item_Name_ID,
                                    pd.DemandDate;
UPDATE [~ResourceDemandItems]
  SET
      Item_PlannedHours = tt.TotalEffort
FROM [~ResourceDemandItems] c WITH (NOLOCK)
     CROSS APPLY
(
    SELECT SUM(da.Effort) TotalEffort
    FROM [~ResourceDemandDailyDistribution] da WITH (NOLOCK)
    WHERE c.Item_Name_Id = da.EntityId
) tt
WHERE c.EntityType = 'CAL'
    AND tt.TotalEffort IS NOT NULL;
            ";

        /// <summary>
        /// Counts the demand items.
        /// </summary>
        private const string DemandItemCount = "SELECT COUNT(1) FROM [~ResourceDemandItems] WITH (NOLOCK);";

        /// <summary>
        /// Task dependency query.
        /// </summary>
        private const string DependencyQuery = @"
DECLARE @DependencyGroup TABLE(GroupId UNIQUEIDENTIFIER);

INSERT INTO @DependencyGroup(GroupId)
       SELECT DISTINCT
              tr.GroupId
       FROM Tasks t WITH (NOLOCK)
            INNER JOIN TaskRelation tr WITH (NOLOCK) ON t.TaskIdentity = tr.TaskIdentity
       WHERE t.Deleted = t.Draft
             AND t.TaskId IN
       (
           SELECT ta.TaskId
           FROM [~ResourceDemandItems] rdi WITH (NOLOCK)
                INNER JOIN Taskassignment ta WITH (NOLOCK) ON rdi.[Item_Name_Id] = ta.TaskassignmentId
       );

INSERT INTO [~RSWDependency]
(PredecessorId,
 TaskId,
 [Type],
 Lag
)
       SELECT pt.ParentTaskId,
              t.TaskId,
              pt.DependencyType,
              pt.LagTime
       FROM Tasks t WITH (NOLOCK)
            INNER JOIN ProjectTaskDependencies pt WITH (NOLOCK) ON pt.TaskId = t.TaskId
                                                                   AND pt.MoveAffectedTaskDate = 0x01
                                                                   AND t.Deleted = t.Draft
            INNER JOIN Tasks t2 WITH (NOLOCK) ON t2.TaskId = pt.ParentTaskId
                                                 AND t2.Deleted = t2.Draft
            CROSS APPLY
       (
           SELECT TaskIdentity
           FROM TaskRelation tr WITH (NOLOCK)
                INNER JOIN @DependencyGroup dg ON tr.GroupId = dg.GroupId
           WHERE tr.TaskIdentity = t.TaskIdentity
       ) tt;

INSERT INTO [~RSWDependencyTasks]
(TaskId,
 WorkgroupId,
 PlannedStart,
 PlannedFinish,
 Duration
)
       SELECT t.TaskId,
              e.AssociatedWorkgroup,
              t.PlannedStart,
              t.PlannedFinish,
              t.Duration
       FROM Tasks t WITH (NOLOCK)
            INNER JOIN Engagement e WITH (NOLOCK) ON t.EngagementId = e.EngagementId
       WHERE t.Deleted = t.Draft
             AND t.TaskId IN
       (
           SELECT TaskId
           FROM [~RSWDependency] WITH (NOLOCK)
           UNION
           SELECT PredecessorId
           FROM [~RSWDependency] WITH (NOLOCK)
       );

INSERT INTO [~RSWDependencyAssignments]
(AssignmentId,
 TaskId,
 ResourceId,
 PlannedStart,
 PlannedFinish,
 PlannedEffort,
 Duration
)
       SELECT ta.TaskAssignmentId,
              ta.TaskId,
              ta.ResourceId,
              ta.PlannedStart,
              ta.PlannedFinish,
              CASE @PNDUnit
                  WHEN 'H'
                  THEN ta.PlannedHours
                  WHEN 'D'
                  THEN ta.PlannedDays
                  ELSE ta.PlannedFTE
              END,
              ta.Duration
       FROM [~RSWDependencyTasks] dp WITH (NOLOCK)
            INNER JOIN Tasks t WITH (NOLOCK) ON dp.TaskId = t.Taskid
            INNER JOIN TaskAssignment ta WITH (NOLOCK) ON ta.TaskId = t.TaskId
                                                          AND ta.Deleted = t.Deleted
                                                          AND ISNULL(ta.ResourceId, @NULLID) <> @NULLID
                                                          AND NOT EXISTS
       (
           SELECT TOP 1 1
           FROM [~ResourceDemandItems] rdi WITH (NOLOCK)
           WHERE rdi.[Item_Name_Id] = ta.TaskassignmentId
       );
";

        /// <summary>
        /// Filter on resource locations.
        /// </summary>
        private const string LocationsFilter = @" EXISTS(SELECT TOP 1 1 FROM @LocationCriteria lc 
INNER JOIN ResourceAddress ra WITH (NOLOCK) ON ra.ResourceId = pr.ResourceId AND ra.ResourceLocationId = lc.Id)";

        /// <summary>
        /// Filter on cost centers.
        /// </summary>
        private const string CostCenterFilter = @" EXISTS(SELECT TOP 1 1 FROM  @CostCenterCriteria ccc 
INNER JOIN Resources rr WITH (NOLOCK) ON rr.ResourceId = pr.ResourceId AND rr.CostCenterId = ccc.Id)";

        /// <summary>
        /// Filter on the primary function of a resource.
        /// </summary>
        private const string PrimaryFunctionsFilter = @"EXISTS
(
    SELECT TOP 1 1
    FROM @FunctionCriteria fc
         INNER JOIN Resources r WITH (NOLOCK) ON r.ResourceId = pr.ResourceId
                                                 AND r.PrimaryFunctionId = fc.Id
)";

        /// <summary>
        /// Child workgroups of the workgroup criteria.
        /// </summary>
        private const string WorkgroupChildrenQuery = @"         UNION
         SELECT w.WorkgroupId
         FROM @WorkgroupCriteria wc
              INNER JOIN WorkgroupRelation wr WITH (NOLOCK) ON wc.Id = wr.ParentWorkgroupID
              INNER JOIN Workgroup w WITH (NOLOCK) ON wr.ChildWorkgroupId = w.WorkgroupId
                                                      AND w.Deleted = 0x00
              INNER JOIN @AccessibleWorkgroups aw ON aw.WorkgroupId = w.WorkgroupId
";

        /// <summary>
        /// AccessibleResourcesQuery.
        /// </summary>
        private string AccessibleResourcesQuery = string.Format(@"
   INSERT INTO [~DemandResources]
(ResourceId, 
 ResourceType, 
 WorkgroupId, 
 CreateAccess
)
       SELECT tt2.ResourceId, 
              r.ResourceType, 
              wm.WorkgroupId, 
              MAX(tt2.Cal)^MAX(tt2.Opp)^MAX(tt2.Pr)^MAX(tt2.Ta)^MAX(tt2.Prt)^MAX(tt2.Req)
       FROM
       (
           SELECT tt.ResourceId,
                  CASE
                      WHEN tt.FeatureCode = 'PR'
                      THEN {0}
                      ELSE 0
                  END Cal,
                  CASE
                      WHEN tt.FeatureCode = 'TTP'
                      THEN {1}
                      ELSE 0
                  END Opp,
                  CASE
                      WHEN tt.FeatureCode = 'TTP'
                      THEN {2}
                      ELSE 0
                  END Pr,
                  CASE
                      WHEN tt.FeatureCode = 'TTP'
                      THEN {3}
                      ELSE 0
                  END Ta,
                  CASE
                      WHEN tt.FeatureCode = 'TTP'
                      THEN {4}
                      ELSE 0
                  END Prt,
                  CASE
                      WHEN tt.FeatureCode = 'PR'
                      THEN {5}
                      ELSE 0
                  END Req
           FROM
           (
               SELECT pr.ResourceId, 
                      rf.FeatureCode
               FROM @PosibleResources pr
                    LEFT JOIN ResourceFeature rf WITH(NOLOCK) ON rf.ResourceId = pr.ResourceId
                                                                 AND rf.FeatureCode IN('PR', 'TTP')
               UNION
               SELECT pr.ResourceId, 
                      vr.FeatureCode
               FROM @PosibleResources pr
                    LEFT JOIN vResRoleFeat vr WITH(NOLOCK) ON vr.ResourceId = pr.ResourceId
                                                              AND vr.FeatureCode IN('PR', 'TTP')
           ) tt
       ) tt2
       INNER JOIN Resources r WITH(NOLOCK) ON tt2.ResourceId = r.ResourceId
       INNER JOIN WorkgroupMember wm WITH(NOLOCK) ON r.ResourceId = wm.ResourceId
                                                     AND wm.Historical = 0x0
       GROUP BY tt2.ResourceId, 
                r.ResourceType, 
                wm.WorkgroupId;

WITH workgroupAccess(WorkgroupId)
     AS (
     SELECT wa.WorkgroupId
     FROM WorkgroupAccessResources wa WITH (NOLOCK)
          INNER JOIN Workgroup w WITH (NOLOCK) ON w.WorkgroupId = wa.WorkgroupId
                                                  AND w.Deleted = 0x00
     WHERE wa.WorkgroupAccessResourceId = @ResourceId
     UNION
     SELECT wa.WorkgroupId
     FROM WorkgroupAccessRoles wa WITH (NOLOCK)
          INNER JOIN Workgroup w WITH (NOLOCK) ON w.WorkgroupId = wa.WorkgroupId
                                                  AND w.Deleted = 0x00
          INNER JOIN ResourceRole rr WITH (NOLOCK) ON rr.RoleId = wa.WorkgroupAccessRoleID
     WHERE rr.ResourceId = @ResourceId)
     UPDATE [~DemandResources]
       SET
           CreateAccess = dr.CreateAccess^1
     FROM [~DemandResources] dr WITH (NOLOCK)
          LEFT OUTER JOIN workgroupAccess wa ON wa.WorkgroupId = dr.WorkgroupId
     WHERE wa.WorkgroupId IS NULL
           AND dr.CreateAccess&1 = 1;

DECLARE @RestrictResources BIT= 0x0, @IncludeExemptResources BIT= 0x0, @IncludeChildWorkgroup BIT= 0x0;
SELECT @RestrictResources = RestrictResources,
       @IncludeExemptResources = IncludeExemptResources,
       @IncludeChildWorkgroup = IncludeChildWorkgroup
FROM ResourceManagerRestriction WITH (NOLOCK)
WHERE RMResourceId = @ResourceId;
IF @RestrictResources = 0x1
    BEGIN
        UPDATE [~DemandResources]
          SET
              RestrictedResource = 0x1;
        UPDATE [~DemandResources]
          SET
              RestrictedResource = 0x0
        FROM [~DemandResources] r
             INNER JOIN ResourceManagerResourceRestriction rr WITH (NOLOCK) ON rr.RMResourceId = @ResourceId
                                                                               AND r.ResourceId = rr.ResourceId;
        IF @IncludeExemptResources = 0x1
            UPDATE [~DemandResources]
              SET
                  RestrictedResource = 0x0
            FROM [~DemandResources] r
                 INNER JOIN Resources rr WITH (NOLOCK) ON r.ResourceId = rr.ResourceId
            WHERE r.RestrictedResource = 0x1
                  AND rr.ExemptFromResRequest = 0x1;
        UPDATE [~DemandResources]
          SET
              RestrictedResource = 0x0
        FROM [~DemandResources] r
             INNER JOIN WorkgroupMember wm WITH (NOLOCK) ON r.ResourceId = wm.ResourceId
                                                            AND wm.historical = 0x0
             INNER JOIN ResourceManagerWorkgroupRestriction wr WITH (NOLOCK) ON wr.RMResourceId = @ResourceId
                                                                                AND wr.WorkgroupId = wm.WorkgroupId
        WHERE r.RestrictedResource = 0x1;
        IF @IncludeChildWorkgroup = 0x1
            UPDATE [~DemandResources]
              SET
                  RestrictedResource = 0x0
            FROM [~DemandResources] r
                 INNER JOIN WorkgroupMember wm WITH (NOLOCK) ON r.ResourceId = wm.ResourceId
                                                                AND wm.historical = 0x0
                 INNER JOIN ResourceManagerWorkgroupRestriction wr WITH (NOLOCK) ON wr.RMResourceId = @ResourceId
                 INNER JOIN Workgroup wp WITH (NOLOCK) ON wp.WorkGroupid = wr.WorkgroupId
                                                          AND wp.Deleted = 0x0
                 INNER JOIN Workgroup wc WITH (NOLOCK) ON wm.WorkgroupId = wc.WorkgroupId
                                                          AND wc.Deleted = 0x0
                                                          AND wc.OBS LIKE wp.OBS+'.%'
            WHERE r.RestrictedResource = 0x1;
        UPDATE [~DemandResources]
          SET
              CreateAccess = 0
        WHERE RestrictedResource = 0x1;
    END;
", 1, 4, 2, 8, 16, 32);
        #endregion

        #region Cached
        /// <summary>
        /// Creates the demand query providers that supply the per-demand-type insert, status filter
        /// and access fragments in GenerateDemandItemsQuery.
        /// </summary>
        private readonly IDemandQueryProviderFactory _demandQueryProviderFactory;
        /// <summary>
        /// Supplies the worksheet settings stored for the requesting resource;
        /// GenerateDemandItemsQuery substitutes a new WorkgroupSettingsModel when it returns null.
        /// </summary>
        private readonly IResourceSchedulingWorksheetSettingsRepository _resourceSchedulingWorksheetSettingsRepository;
        /// <summary>
        /// Provides the transaction scope and the connection that PopulateEnvironment runs the
        /// joined batch on.
        /// </summary>
        private readonly IConnectionProvider _connectionProvider;

        #endregion

        /// <summary>
        /// Constructor.
        /// </summary>
        public DemandCriteriaExecuter(IDemandQueryProviderFactory demandQueryProviderFactory, IResourceSchedulingWorksheetSettingsRepository resourceSchedulingWorksheetSettingsRepository, IConnectionProvider connectionProvider)
        {
            // Each dependency is checked with ArgumentIsNotNull, naming its parameter, before any
            // field is assigned.
            demandQueryProviderFactory.ArgumentIsNotNull(nameof(demandQueryProviderFactory));
            resourceSchedulingWorksheetSettingsRepository.ArgumentIsNotNull(nameof(resourceSchedulingWorksheetSettingsRepository));
            connectionProvider.ArgumentIsNotNull(nameof(connectionProvider));
            _demandQueryProviderFactory = demandQueryProviderFactory;
            _resourceSchedulingWorksheetSettingsRepository = resourceSchedulingWorksheetSettingsRepository;
            _connectionProvider = connectionProvider;
        }

        #region Utils

        /// <summary>
        /// Generates accessible resource table expression.
        /// </summary>
        /// <param name="criteria">Resource scheduling demand criteria.</param>
        internal static string GenerateAccessbleResourcesTableExpression(DemandCriteriaModel criteria)
        {
            // Collects EXISTS conditions on the possible-resource alias pr. They are joined with
            // AND, so a resource must match every supplied category, while within one category a
            // match on any listed id is enough. Example: functions {F1, F2} and location {L1} give
            // WHERE EXISTS(function F1 or F2) AND EXISTS(location L1). A category with no ids adds
            // no condition.
            var filters = new List<string>();
            // Function, location and cost center lists only narrow the candidates. The candidates
            // come from the resource list, where a resource is kept only with a current membership
            // in a workgroup returned by FT_GetResManagersWorkGroups, and from the workgroup list
            // intersected with those workgroups. With both lists empty, @PosibleResources stays
            // empty and no resource is found.
            if (criteria.FunctionCriteria.Criterias.Any())
            {
                // With IncludePrimaryFunctions, only a resource's PrimaryFunctionId is compared;
                // otherwise any ResourceFunction row for a listed function qualifies. Only one of
                // the two filters is added, and both read @FunctionCriteria, which is filled from
                // the same list.
                filters.Add(criteria.FunctionCriteria.IncludePrimaryFunctions ? PrimaryFunctionsFilter : AllFunctionsFilter);
            }

            // The location filter matches ResourceAddress.ResourceLocationId against
            // @LocationCriteria, so any address of the resource can satisfy it.
            if (criteria.ResourceLocationCriteria.Criterias.Any())
            {
                filters.Add(LocationsFilter);
            }
            // The cost center filter compares the single Resources.CostCenterId of the resource
            // with the ids in @CostCenterCriteria.
            if (criteria.CostCenterCriteria.Criterias.Any())
            {
                filters.Add(CostCenterFilter);
            }
            // Placeholders 0 to 4 become one INSERT per criterion id, and an empty criteria list
            // leaves its table variable empty. Placeholder 5 always appends the child-workgroup
            // UNION, so accessible direct children of each workgroup criterion are always included.
            // Placeholder 6 is the optional WHERE.
            return string.Format(AccessibleResourceTableExpressionQuery
                , string.Join(string.Empty, criteria.WorkgroupCriteria.Criterias.Select(x => $"INSERT INTO @WorkgroupCriteria SELECT '{x.Id}';"))
                , string.Join(string.Empty, criteria.ResourceCriteria.Criterias.Select(x => $"INSERT INTO @ResourceCriteria SELECT '{x.Id}';"))
                , string.Join(string.Empty, criteria.FunctionCriteria.Criterias.Select(x => $"INSERT INTO @FunctionCriteria SELECT '{x.Id}';"))
                , string.Join(string.Empty, criteria.ResourceLocationCriteria.Criterias.Select(x => $"INSERT INTO @LocationCriteria SELECT '{x.Id}';"))
                , string.Join(string.Empty, criteria.CostCenterCriteria.Criterias.Select(x => $"INSERT INTO @CostCenterCriteria SELECT '{x.Id}';"))
                , string.Join(string.Empty, new string[] { WorkgroupChildrenQuery })
                , filters.Any() ? "WHERE " + string.Join(" AND ", filters) : string.Empty
            );
        }

        internal static string GenerateAccessbleItemsTableExpression(DemandCriteriaModel criteria)
        {
            // Placeholder {0} receives the customer inserts and {1} the project inserts, with no
            // separator between them; this works because each generated INSERT ends with a
            // semicolon.
            return string.Format(AccessibleItemTableExpressionQuery
                , string.Join(string.Empty, criteria.CustomerCriteria.Criterias.Select(x => $"INSERT INTO @CustomerCriteria SELECT '{x.Id}';"))
                , string.Join(string.Empty, criteria.ProjectCriteria.Criterias.Select(x => $"INSERT INTO @ProjectCriteria SELECT '{x.Id}';")));

        }

        /// <summary>
        /// Generate queries.
        /// </summary>
        private string GenerateAccessbleResourcesQuery(DemandCriteriaModel criteria)
        {
            // Appends the fixed [~DemandResources] insert after the table expression, because it
            // reads the @PosibleResources declared there. CreateAccess is a bit mask built from
            // the format arguments 1, 4, 2, 8, 16 and 32 for the Cal, Opp, Pr, Ta, Prt and Req
            // columns. Each column is a different bit, so the XOR of their maxima acts as OR.
            // Example: feature PR alone gives 1+32 = 33, TTP alone gives 4+2+8+16 = 30, and both
            // give 63. A later update clears bit 1 (33 becomes 32) where the workgroup is outside
            // the resource's workgroup access, and restricted resources end with 0.
            return GenerateAccessbleResourcesTableExpression(criteria) + AccessibleResourcesQuery;
        }

        /// <summary>
        /// Generates common part of the query.
        /// </summary>
        private void GenerateCommonSql()
        {
            // With ForceExecution the clause becomes 1=0, so the early-return check can never be
            // true and the work tables are always rebuilt; otherwise 1=1 leaves the decision to
            // @@ROWCOUNT.
            var forceToRunStore = _forceExecution ? "1=0" : "1=1";
            // The settings UPDATE only touches rows whose CriteriaId, CriteriaLastUpdatedOn or
            // ShowAssignedResource differ from this call. @@ROWCOUNT = 0 therefore means the
            // stored settings already describe this request, and the batch then selects the
            // existing item count and RETURNs, skipping every later fragment. Otherwise the
            // fragment records the new values, reads PNDUnit back ('H' if no row), truncates the
            // six work tables and creates #Assignment empty. Placeholders {0} and {2} take the
            // criteria Id, {1} and {3} take the True or False text, {6} takes the ITD bit, and {7}
            // takes the language with its quotes doubled.
            _queries.Add(string.Format(@"SET NOCOUNT ON;
UPDATE [~RSWSettings] 
SET CriteriaId = '{0}', CriteriaLastUpdatedOn = @CriteriaLastUpdatedOn, ShowAssignedResource = '{1}'
WHERE CriteriaId <> '{2}' OR CriteriaLastUpdatedOn <> @CriteriaLastUpdatedOn OR ShowAssignedResource <> '{3}';

IF @@ROWCOUNT = 0 AND {4}
BEGIN
    {5}
    RETURN;
END

DECLARE @NullId UNIQUEIDENTIFIER = '00000000-0000-0000-0000-000000000000';
DECLARE @PNDUnit  CHAR(1) = 'H', @ShowAssignedResource BIT, @TIMECONTROL	CHAR(1);
DECLARE @CurrentDate  DATE =GETDATE();
DECLARE @ITD BIT = {6};
DECLARE @Lang VARCHAR(3) = '{7}';
DECLARE @Calendar NVARCHAR(255)= dbo.F_GetPageContent('61093', @Lang, @ITD), 
@ProjectTeam NVARCHAR(255)= dbo.F_GetPageContent('71268', @Lang, @ITD), 
@Engagement NVARCHAR(255)= dbo.F_GetPageContent('47461', @Lang, @ITD), 
@Request NVARCHAR(255)= dbo.F_GetPageContent('61097', @Lang, @ITD), 
@Project NVARCHAR(255)= dbo.F_GetPageContent('71273', @Lang, @ITD), 
@Opportunity NVARCHAR(255)= dbo.F_GetPageContent('61096', @Lang, @ITD),
@UnasResource NVARCHAR(255)= '('+ISNULL(REPLACE(dbo.F_GetPageContent('96994', @Lang, @ITD), 'ÿxÿ', dbo.F_GetCaption(@Lang, 'SingularTitle', 'Resource', @ITD)), 'Unassigned Resource')+')',
@UnasWorkgroup NVARCHAR(255)= '('+ISNULL(REPLACE(dbo.F_GetPageContent('96994', @Lang, @ITD), 'ÿxÿ', dbo.F_GetCaption(@Lang, 'SingularTitle', 'Workgroup', @ITD)), 'Unassigned Workgroup')+')';

SELECT @PNDUnit = PNDUnit, @ShowAssignedResource=ShowAssignedResource FROM [~RSWSettings] WITH (NOLOCK);
SELECT  @TIMECONTROL=CODE  FROM TimeControl WITH (NOLOCK)  WHERE Selected=0x1
					
TRUNCATE TABLE[~DemandResources];
TRUNCATE TABLE[~ResourceDemandItems];
TRUNCATE TABLE[~ResourceDemandDailyDistribution];
TRUNCATE TABLE[~RSWDependency];
TRUNCATE TABLE[~RSWDependencyTasks];
TRUNCATE TABLE[~RSWDependencyAssignments];

CREATE TABLE #Assignment 
(ProjectId           UNIQUEIDENTIFIER, 
 TaskId              UNIQUEIDENTIFIER, 
 TaskAssignmentId    UNIQUEIDENTIFIER, 
 ResourceId          UNIQUEIDENTIFIER, 
 RequestedResourceId UNIQUEIDENTIFIER, 
 RequestNumber       NVARCHAR(255), 
 CurrentStatus       VARCHAR(3), 
 RequestId           UNIQUEIDENTIFIER, 
 PlannedStart        DATETIME, 
 PlannedFinish       DATETIME, 
 PlannedHours        NUMERIC(12, 5), 
 PlannedDays         NUMERIC(12, 5), 
 PlannedFTE          NUMERIC(12, 5), 
 ManagerComment      NVARCHAR(MAX), 
 FunctionId          UNIQUEIDENTIFIER, 
 SoftBooked          BIT, 
 [Committed]         BIT, 
 ConversionToDay     NUMERIC(12, 5), 
 LoadingMethod       TINYINT, 
 Locked              BIT, 
 IncludeInRD         BIT, 
 Duration            SMALLINT, 
 TaskStatus          VARCHAR(3), 
 ID                  BIGINT DEFAULT 0,
 PRIMARY KEY(TaskAssignmentId)
);
", _criteria.Id, _showAssignedResource
   , _criteria.Id, _showAssignedResource
   , forceToRunStore, DemandItemCount
   , _itd ? "0x01" : "0x00", _language?.Replace("'", "''")));
        }

        /// <summary>
        /// Generates intermediate part of the query.
        /// </summary>
        private void GenerateIntermediateSql()
        {
            // Cleans the project criteria and derives projects from customers. Deleted, closed
            // (status 'C') or unknown projects are removed first. If customers are listed and no
            // projects remain, the customers' open projects whose status is HistogramIncluded for
            // PRJ or PRT become the list. If projects remain, only those belonging to a listed
            // customer with such a status are kept. Example: customer C1 with listed projects P2
            // (closed) and P3 (another customer's): P2 goes in the first delete and P3 in the
            // last, leaving none. Both Exists flags are computed before this expansion, and
            // @ProjectCriteriaExists is also set when only customers are listed.
            _queries.Add(@"
DELETE @ProjectCriteria
FROM @ProjectCriteria pcr
WHERE EXISTS
(
    SELECT TOP 1 1
    FROM Project p WITH(NOLOCK)
    WHERE p.ProjectId = pcr.Id
          AND (p.Deleted = 0x1
               OR ProjectStatus = 'C')
);
DELETE @ProjectCriteria
FROM @ProjectCriteria pcr
WHERE NOT EXISTS
(
    SELECT TOP 1 1
    FROM Project p WITH(NOLOCK)
    WHERE p.ProjectId = pcr.Id
);

DECLARE @CustomerCriteriaExists BIT= CASE
                                         WHEN EXISTS
(
    SELECT TOP 1 1
    FROM @CustomerCriteria
)
                                         THEN 0x1
                                         ELSE 0x0
                                     END;
DECLARE @ProjectCriteriaExists BIT= CASE
                                        WHEN EXISTS
(
    SELECT TOP 1 1
    FROM @ProjectCriteria
    UNION
    SELECT TOP 1 1
    FROM @CustomerCriteria
)
                                        THEN 0x1
                                        ELSE 0x0
                                    END;

IF EXISTS
(
    SELECT TOP 1 1
    FROM @CustomerCriteria
)
    BEGIN
        IF NOT EXISTS
        (
            SELECT TOP 1 1
            FROM @ProjectCriteria
        )
            BEGIN
                INSERT INTO @ProjectCriteria(Id)
                       SELECT p.ProjectId
                       FROM @CustomerCriteria cr
                            INNER JOIN Project p WITH(NOLOCK) ON cr.Id = p.CustomerId
                                                                 AND p.Deleted = 0x0
                                                                 AND p.ProjectStatus <> 'C'
                                                                 AND p.ProjectStatus IN(SELECT DISTINCT 
                                                                                               StatusCode
                                                                                        FROM ScenarioCommittedStatus WITH(NOLOCK)
                                                                                        WHERE(Type = 'PRJ'
                                                                                              OR TYPE = 'PRT')
                                                                                             AND HistogramIncluded = 0x1);
        END;
            ELSE
            BEGIN
                DELETE @ProjectCriteria
                FROM @ProjectCriteria pcr
                WHERE NOT EXISTS
                (
                    SELECT TOP 1 1
                    FROM @CustomerCriteria cr
                         INNER JOIN Project p WITH(NOLOCK) ON cr.Id = p.CustomerId
                                                              AND p.Deleted = 0x0
                                                              AND p.ProjectStatus <> 'C'
                                                              AND p.ProjectStatus IN
                    (
                        SELECT DISTINCT 
                               StatusCode
                        FROM ScenarioCommittedStatus WITH(NOLOCK)
                        WHERE(Type = 'PRJ'
                              OR TYPE = 'PRT')
                             AND HistogramIncluded = 0x1
                    )
                    WHERE p.ProjectId = pcr.Id
                );
        END;
END;");
        }

        /// <summary>
        /// Generate final part of the query.
        /// </summary>
        private void GenerateFinalSQL()
        {
            // Rows whose resource or workgroup id is @NullId get the localized unassigned labels.
            // Edit and delete access are cleared for items of restricted resources, for PRJ items
            // of projects with ServiceSchedulerEnabled, and for CAL items whose availability is
            // locked. #RSWSessionItems then gathers the demand items (IsDependency 0) plus the
            // dependency tasks, dependency assignments and matching project team rows that are not
            // already items (IsDependency 1). Its EntityId primary key requires these sets not to
            // share an id. The stored session items for @ResourceId are synced to that set, and
            // the closing COUNT is what ExecuteScalar returns.
            _queries.Add(@"
UPDATE [~ResourceDemandItems]
  SET
      Resource_Name = @UnasResource
WHERE Resource_Name_Id = @NullId;
UPDATE [~ResourceDemandItems]
  SET
      Resource_Workgroup = @UnasWorkgroup
WHERE Resource_Workgroup_Id = @NullId;
UPDATE [~ResourceDemandItems]
  SET
      EditAccess = 0x00,
      DeleteAccess = 0x00
FROM [~ResourceDemandItems] rdi WITH (NOLOCK)
     INNER JOIN [~DemandResources] rr WITH (NOLOCK) ON rdi.Resource_Name_Id = rr.ResourceId
                                                       AND rr.RestrictedResource = 0x01;
UPDATE [~ResourceDemandItems]
  SET
      EditAccess = 0x00,
      DeleteAccess = 0x00
FROM [~ResourceDemandItems] rdi WITH (NOLOCK)
     INNER JOIN Project p WITH (NOLOCK) ON rdi.EntityType = 'PRJ'
                                           AND rdi.Entity_Name_Id = p.ProjectId
                                           AND p.ServiceSchedulerEnabled = 0x1;


UPDATE [~ResourceDemandItems]
  SET
      EditAccess = 0x00,
      DeleteAccess = 0x00
FROM [~ResourceDemandItems] rdi WITH (NOLOCK)
     INNER JOIN ResourceAvailability ra WITH (NOLOCK) ON rdi.Item_Name_Id = ra.AvailabilityId
                                                         AND ra.Locked  > 0
WHERE rdi.EntityType = 'CAL';

CREATE TABLE #RSWSessionItems
(EntityId  UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
 IsDependency bit
 );

Insert into #RSWSessionItems
        SELECT [Item_Name_Id],
        CAST(0 AS BIT)
FROM [~ResourceDemandItems] WITH (NOLOCK)
UNION ALL
SELECT TaskId,
        CAST(1 AS BIT)
FROM [~RSWDependencyTasks] WITH (NOLOCK)
UNION ALL
SELECT AssignmentId,
        CAST(1 AS BIT)
FROM [~RSWDependencyAssignments] WITH (NOLOCK)
UNION ALL
SELECT pt.ProjectTeamId,
        CAST(1 AS BIT)
FROM
(
    SELECT rdi.Resource_Name_Id ResourceId,
            rdi.Entity_Name_Id ProjectId
    FROM [~ResourceDemandItems] rdi WITH (NOLOCK)
    WHERE rdi.EntityType IN('PRT', 'PRJ')
    UNION
    SELECT ta.ResourceId,
            ta.ProjectId
    FROM [~RSWDependencyAssignments] da WITH (NOLOCK)
        INNER JOIN TaskAssignment ta WITH (NOLOCK) ON da.AssignmentId = ta.TaskAssignmentId
                                                        AND ta.Deleted = 0x0
) tt
INNER JOIN ProjectTeam pt WITH (NOLOCK) ON tt.ResourceId = pt.ResourceId
                                            AND tt.ProjectId = pt.ProjectId
WHERE pt.Deleted = 0x0
        AND NOT EXISTS
(
    SELECT TOP 1 1
    FROM [~ResourceDemandItems] rdi WITH (NOLOCK)
    WHERE pt.ProjectTeamId = rdi.Item_Name_Id
);

DELETE ResourceSchedulingWorksheetSessionItems
FROM ResourceSchedulingWorksheetSessionItems RSWSession
LEFT OUTER JOIN #RSWSessionItems tRSWSession ON tRSWSession.EntityId = RSWSession.EntityId
WHERE tRSWSession.EntityId IS NULL AND RSWSession.ResourceId = @ResourceId;

INSERT INTO ResourceSchedulingWorksheetSessionItems
Select tRSWSession.EntityId, @ResourceId, tRSWSession.IsDependency
FROM #RSWSessionItems tRSWSession
LEFT OUTER JOIN ResourceSchedulingWorksheetSessionItems RSWSession WITH (NOLOCK) ON RSWSession.EntityId = tRSWSession.EntityId AND RSWSession.ResourceId = @ResourceId
WHERE RSWSession.EntityID IS NULL;

  SELECT COUNT(1) FROM [~ResourceDemandItems] WITH (NOLOCK);
SET NOCOUNT OFF;
");
        }

        /// <summary>
        /// GenerateDailyDistributionQuery.
        /// </summary>
        private void GenerateDailyDistributionQuery()
        {
            // Turns every demand item into per-day rows in [~ResourceDemandDailyDistribution].
            // ENG, OPP, REQ and PRT items read the day rows of the highest-ID snapshot in their
            // demand table, and PRJ items join #Assignment. CAL items get one row per WorkingDays
            // date in their planned range, skipping the resource's non-working days unless
            // WeekendOn is set. Hours are divided by the item's ConversionToDay unless @PNDUnit is
            // 'H', giving 0 when that conversion is 0. Example: a part-day entry from 09:00 to
            // 13:30 is 16200 s / 3600 = 4.5 h, or 0.5625 with unit D and conversion 8. CAL items'
            // planned hours become the sum of their rows.
            _queries.Add(DailyDistributionQuery);
        }

        /// <summary>
        /// Generate demand items query.
        /// </summary>
        private void GenerateDemandItemsQuery()
        {
            // The factory is used twice: first to build the demand queries from the features and
            // criteria, then to build the provider that receives them together with the same
            // criteria, the features and the worksheet settings stored for _resourceId. A missing
            // settings record is replaced by a default WorkgroupSettingsModel instead of passing
            // null.
            var queryProvider = _demandQueryProviderFactory.Create(
                new DemandQueryProviderArgs()
                {
                    Criteria = _criteria,
                    DemandQueries = _demandQueryProviderFactory.Create(new DemandQueriesArgs()
                    {
                        Features = _features,
                        Criteria = _criteria
                    }),
                    Features = _features,
                    WorkgroupSettings = _resourceSchedulingWorksheetSettingsRepository.GetByResourceId(_resourceId) ?? new WorkgroupSettingsModel()
                });

            // Each selected demand type adds four fragments in a fixed order (insert, resource
            // request status filter, view ACL, edit ACL), so each type's insert text precedes its
            // filter and access texts in the batch. An empty DemandTypeCriteria adds nothing here,
            // leaving [~ResourceDemandItems] empty and the final count 0.
            foreach (var demandTypeCriteria in _criteria.DemandTypeCriteria)
            {
                _queries.Add(queryProvider.GetInsertQuery(demandTypeCriteria));
                _queries.Add(queryProvider.GetResourceRequestStatusFilterQuery(demandTypeCriteria));
                _queries.Add(queryProvider.GetViewAclQuery(demandTypeCriteria));
                _queries.Add(queryProvider.GetEditAclQuery(demandTypeCriteria));
            }
        }

        /// <summary>
        /// Fills the three [~RSWDependency*] tables from project tasks related to the PRJ demand
        /// items. It finds the TaskRelation groups of the tasks behind those assignments and
        /// records dependencies flagged MoveAffectedTaskDate between tasks of those groups. It
        /// copies the tasks on both sides with their engagement's AssociatedWorkgroup and dates,
        /// then copies those tasks' assignments that have a resource and are not demand items
        /// themselves. Effort is PlannedHours for unit 'H', PlannedDays for 'D' and PlannedFTE
        /// otherwise.
        /// </summary>
        private void GenerateDependencyQuery()
        {
            _queries.Add(DependencyQuery);
        }

        /// <summary>
        /// Generate demand queries.
        /// </summary>
        private void GenerateQueries()
        {
            // Cleared so a second ExecuteCriteria on the same instance does not carry the previous
            // call's fragments into the new batch.
            _queries.Clear();
            // Must come first: it opens with SET NOCOUNT ON, may RETURN before anything else runs,
            // and declares @PNDUnit, @NullId, the labels and #Assignment, which later fragments
            // use.
            GenerateCommonSql();
            // Declares the criteria table variables and @PosibleResources, then fills
            // [~DemandResources], which the availability filter and the final access updates read.
            _queries.Add(GenerateAccessbleResourcesQuery(_criteria));
            // Must precede the intermediate fragment, which reads and edits the customer and
            // project tables declared here.
            _queries.Add(GenerateAccessbleItemsTableExpression(_criteria));
            GenerateIntermediateSql();
            // Provider fragments come after the project list cleanup and before the distribution
            // step, which reads [~ResourceDemandItems].
            GenerateDemandItemsQuery();
            // The distribution step reads every item type from [~ResourceDemandItems] and
            // #Assignment, so it must follow the provider fragments.
            GenerateDailyDistributionQuery();

            // The SQL checks the type and limits again, reading them as parameters. Capacity is
            // HoursPerDay times the workgroup's PercentAvailableWork over 100, divided by a day
            // conversion for unit 'D'. Effort sums distribution rows in the date range, counting
            // only billable ones for type 'B'. Type 'A' or null measures free time as Capacity ×
            // WorkingDays − Effort; any other type measures load in percent, or 999 when there is
            // effort but no capacity. Example: 8 h × 10 days with 50 h of effort gives 30 for 'A'
            // and 62.5 otherwise, and under 'A' with unit 'H' a lower limit of 40 removes that
            // resource.
            if (!string.IsNullOrEmpty(_criteria.AvailabilityType))
            {
                // A resource is filtered when its value is at or below the lower limit, or at or
                // above the upper one. For type 'A' with a unit other than 'H', each limit is
                // first divided by the server's day conversion, which is 8 when that setting is 0.
                // Example: with unit 'D' and conversion 8, a lower limit of 16 becomes 2 days.
                if (_criteria.AvailabilityLowerLimit.HasValue || _criteria.AvailabilityUpperLimit.HasValue)
                {
                    // This step deletes items, distribution rows and resources that are
                    // filtered out. It runs after the distribution step because it sums that table's
                    // effort.
                    _queries.Add(AvailabilityFilter);
                }
            }
            // Comes after the availability filter, so dependencies are collected only for the PRJ
            // items that survived it.
            GenerateDependencyQuery();
            // Comes last, because its closing COUNT over [~ResourceDemandItems] is the scalar that
            // PopulateEnvironment stores.
            GenerateFinalSQL();
        }
        #endregion

        #region Methods
        /// <summary>
        /// Executes the criteria.
        /// </summary>
        public void ExecuteCriteria(DemandCriteriaArgs args)
        {
            // Only the args object, Criteria and Features are checked. The other members are
            // copied into fields as they are, and a null Language becomes an empty @Lang in the
            // SQL.
            args.ArgumentIsNotNull("");
            args.Criteria.ArgumentIsNotNull(nameof(args.Criteria));
            args.Features.ArgumentIsNotNull(nameof(args.Features));
            // These fields carry the request into the generators, which take no parameters; each
            // call overwrites them.
            _resourceId = args.ResourceId;
            _criteria = args.Criteria;
            _features = args.Features;
            _forceExecution = args.ForceExecution;
            _showAssignedResource = args.ShowAssignedResource;
            _language = args.Language;
            _itd = args.ITD;
            // Generation must finish before PopulateEnvironment, which only joins and runs what
            // _queries holds.
            GenerateQueries();
            PopulateEnvironment();
        }
        /// <summary>
        /// Cached items.
        /// </summary>
        private readonly List<string> _queries = new List<string>();

        /// <summary>
        /// Per-call state: _criteria supplies ids, dates and limits to the SQL text and parameters,
        /// and _features drives query provider creation. _forceExecution disables the early return,
        /// while _showAssignedResource, _itd and _language are written into the common fragment.
        /// </summary>
        private DemandCriteriaModel _criteria;
        private ISet<string> _features;
        private bool _forceExecution;
        private Guid _resourceId;
        private bool _showAssignedResource;
        private bool _itd;
        private string _language;
        #endregion

        /// <summary>
        /// Execuetes querys.
        /// </summary>
        private void PopulateEnvironment()
        {
            // The scope is requested with Suppress for both the transaction and its async flow, so
            // the batch does not join a caller's ambient transaction. The connection is taken
            // inside that scope, and both are disposed when the call ends.
            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress
                                                              , TransactionScopeAsyncFlowOption.Suppress))
            using (var connection = _connectionProvider.GetConnection())
            {
                // Fragments are joined with no separator into one batch, so the table variables,
                // #Assignment and the declared variables stay in scope across them. The joined
                // text goes through ParseQueryForTempDb with the resource id and the
                // DemandCriteria entity before it runs. ExecuteScalar returns the first column of
                // the first row of the first result set: the count from the early-return branch or
                // from the final fragment. Anonymous object properties become parameters such as
                // @ResourceId, @StartDate and @CriteriaLastUpdatedOn, which takes its value from
                // UpdatedOn.
                _criteria.TotalDemandItems = connection.ExecuteScalar<int>(string.Join(string.Empty, _queries).ParseQueryForTempDb(_resourceId
                    , CommonServices.AlbezoEntity.DemandCriteria, true)
                                                                           , new
                                                                           {
                                                                               _criteria.Id,
                                                                               ResourceId = _resourceId,
                                                                               _criteria.StartDate,
                                                                               _criteria.FinishDate,
                                                                               _criteria.DaysToDisplay,
                                                                               _criteria.AvailabilityLowerLimit,
                                                                               _criteria.AvailabilityUpperLimit,
                                                                               _criteria.AvailabilityType,
                                                                               CriteriaLastUpdatedOn = _criteria.UpdatedOn
                                                                           });
            }
        }
    }
}
