/*
 * Checks whether pending resource scheduling changes would push any resource past its daily
 * capacity, and returns the staged items that do. Get validates the execution context, opens a
 * connection inside a transaction scope requested with Suppress, and runs one T-SQL batch. The
 * batch text is passed through TempDbUtility.ParseQueryForTempDb together with the resource id
 * before it is executed. Each result row becomes a ResourceDemandModel that carries ErrorCode,
 * FailureType and Name attributes. The only state the class holds is the injected connection
 * provider, so calls to Get share nothing with each other.
 */
namespace Albezo.BusinessServices.Repositories.ResourceScheduling
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Linq;
    using System.Transactions;
    using Albezo.CommonServices;
    using Albezo.CommonServices.Extensions;
    using Albezo.CommonServices.Framework;
    using Albezo.WebApi.Models.ResourceScheduling;
    using Dapper;

    /// <summary>
    /// Capacity and effort are compared in hours per day. A resource's capacity is the HoursPerDay
    /// from FT_GetResourceCapacityPerDay times the workgroup's PercentAvailableWork / 100, e.g. 8 ×
    /// 50 / 100 = 4. Staged daily effort is divided by ConversionToDay, which becomes 1 when
    /// PNDUnit is 'H' or the stored value is 0, so Effort 1 with ConversionToDay 0.125 gives 8. A
    /// partial-day calendar entry from 09:00 to 13:00 counts 14400 s / 3600 = 4 hours on each
    /// working date it spans, skipping that resource's recorded non-working days. With capacity 4
    /// and a day total of 6, staged items with demand that day get FailureType 0 if the workgroup
    /// prevents overbooking, else 1.
    /// </summary>
    public class ResourceLevelingValidatorRepository : IResourceLevelingValidatorRepository
    {
        private const string ValidateResourceLeveling = @"BEGIN
    SET NOCOUNT ON;
    DECLARE @ResourceLeveling BIT= 0x0, @Update CHAR(1)= 'U', @Insert CHAR(1)= 'I', @Delete CHAR(1)= 'D', @Calendar CHAR(3)= 'CAL', @ProjectedResource CHAR(3)= 'ENG', @Service CHAR(3)= 'OPP', @Assignment CHAR(3)= 'PRJ', @TaskIdentity INT, @ProjectTeam CHAR(3)= 'PRT', @RequestDemand CHAR(3)= 'REQ', @Resource CHAR(3)= 'RES', @PNDUnit CHAR(1), @CurrentDate DATE= GETDATE(), @TempCount INT= 0, @Max INT= 0, @Failure TINYINT= 0, @Warning TINYINT= 1;
    DECLARE @ResOverBooked INT= 105;
    DECLARE @CommitedItems TABLE
    (ResourceId      UNIQUEIDENTIFIER,
     Id              INT DEFAULT 0,
     EntityId        UNIQUEIDENTIFIER,
     ParentEntityId  UNIQUEIDENTIFIER,
     TaskIdentity    INT DEFAULT 0,
     EntityType      VARCHAR(3),
     PlannedStart    DATETIME,
     PlannedFinish   DATETIME,
     PlannedHours    NUMERIC(12, 5) DEFAULT 0,
     RSWItem         BIT DEFAULT 0x0,
     Visible         BIT DEFAULT 0x0,
     Changed         BIT DEFAULT 0x0,
     MAXID           INT DEFAULT 0,
     ConversionToDay NUMERIC(5, 3) DEFAULT 1,
     FailureType     TINYINT DEFAULT 0,
     ErrorCode       INT DEFAULT 0,
     Name            NVARCHAR(255) DEFAULT ''
    );
    DECLARE @Resources TABLE
    (ResourceId               UNIQUEIDENTIFIER,
     StartPeriod              DATE,
     EndPeriod                DATE,
     HoursPerDay              NUMERIC(5, 3) DEFAULT 0,
     PreventOverbookResources BIT DEFAULT 0x0
    );
    DECLARE @ResourceBoundaries TABLE
    (ResourceId UNIQUEIDENTIFIER,
     StartDate  DATE,
     EndDate    DATE
    );
    DECLARE @RSW_NonWorkingDays TABLE
    (ResourceId     UNIQUEIDENTIFIER,
     NonWorkingDate DATE
    );
    DECLARE @ResourceCommittedEffort TABLE
    (ResourceId UNIQUEIDENTIFIER,
     DemandDate DATE,
     Effort     NUMERIC(12, 5)
    );
    SELECT @ResourceLeveling = EnableResourceLeveling
    FROM ServerSettings WITH (NOLOCK);
    IF @ResourceLeveling = 0x0
        BEGIN
            SELECT Id,
                   EntityId,
                   FailureType,
                   ErrorCode,
                   Name
            FROM @CommitedItems;
            RETURN;
        END;
    SELECT @PNDUnit = PNDUnit
    FROM [~RSWSettings] WITH (NOlOCK);
    INSERT INTO @CommitedItems
    (ResourceId,
     Id,
     EntityId,
     ParentEntityId,
     TaskIdentity,
     EntityType,
     PlannedStart,
     PlannedFinish,
     RSWItem,
     Visible,
     Changed,
     ConversionToDay
    )
           SELECT rdi.Resource_Name_Id,
                  rdi.Id,
                  rdi.Item_Name_Id,
                  rdi.Entity_Name_Id,
                  ISNULL(t.TaskIdentity, 0),
                  rdi.EntityType,
                  rdi.Item_PlannedStart,
                  rdi.Item_PlannedFinish,
                  0x1,
                  0x1,
                  0x1,
                  CASE
                      WHEN @PNDUnit = 'H'
                           OR rdi.ConversionToDay = 0
                      THEN 1
                      ELSE rdi.ConversionToDay
                  END
           FROM [~ResourceDemandItems] rdi WITH (NOLOCK)
                LEFT JOIN Tasks t WITH (NOLOCK) ON rdi.TaskId = t.TaskId
           WHERE rdi.UserAction IN(@Insert, @Update)
                AND rdi.SystemAction <> @Delete
                AND rdi.Item_Committed = 0x1;
    INSERT INTO @CommitedItems
    (ResourceId,
     EntityId,
     ParentEntityId,
     TaskIdentity,
     EntityType,
     PlannedStart,
     PlannedFinish,
     RSWItem,
     Visible,
     ConversionToDay
    )
           SELECT rda.ResourceId,
                  rda.AssignmentId,
                  p.ProjectId,
                  t.TaskIdentity,
                  @Assignment,
                  rda.PlannedStart,
                  rda.PlannedFinish,
                  0x1,
                  0x0,
                  CASE
                      WHEN @PNDUnit = 'H'
                           OR ta.ConversionToDay = 0
                      THEN 1
                      ELSE ta.ConversionToDay
                  END
           FROM [~RSWDependencyAssignments] rda WITH (NOLOCK)
                INNER JOIN TaskAssignment ta WITH (NOLOCK) ON ta.TaskAssignmentId = rda.AssignmentId
                                                              AND ISNULL(ta.TaskStatus, '') <> 'C'
                INNER JOIN Tasks t WITH (NOLOCK) ON ta.TaskId = t.TaskId
                INNER JOIN Project p WITH (NOLOCK) ON t.ProjectId = p.ProjectId
                INNER JOIN ScenarioCommittedStatus sc WITH (NOLOCK) ON sc.Type = 'PRJ'
                                                                       AND sc.StatusCode = p.ProjectStatus
                                                                       AND ta.Softbooked = sc.SoftBooked
                                                                       AND sc.[Committed] = 0x1
           WHERE rda.Changed = 0x1;
    INSERT INTO @CommitedItems
    (ResourceId,
     EntityId,
     ParentEntityId,
     EntityType,
     PlannedStart,
     PlannedFinish,
     RSWItem,
     Visible,
     ConversionToDay
    )
           SELECT rdp.ResourceId,
                  rdp.ProjectTeamId,
                  p.ProjectId,
                  @ProjectTeam,
                  rdp.StartDate,
                  rdp.FinishDate,
                  0x1,
                  0x0,
                  CASE
                      WHEN @PNDUnit = 'H'
                           OR pt.ConversionToDay = 0
                      THEN 1
                      ELSE pt.ConversionToDay
                  END
           FROM [~RSWDependencyProjectTeams] rdp WITH (NOLOCK)
                INNER JOIN ProjectTeam pt WITH (NOLOCK) ON pt.ProjectTeamId = rdp.ProjectTeamId
                INNER JOIN Project p WITH (NOLOCK) ON pt.ProjectId = p.ProjectId
                INNER JOIN ScenarioCommittedStatus sc WITH (NOLOCK) ON p.ProjectStatus = sc.StatusCode
                                                                       AND sc.[Type] = 'PRT'
                                                                       AND sc.SoftBooked = pt.SoftBooked
                                                                       AND sc.Committed = 0x1
           WHERE rdp.Changed = 0x1;
    INSERT INTO @Resources
    (ResourceId,
     StartPeriod,
     EndPeriod,
     HoursPerDay,
     PreventOverbookResources
    )
           SELECT rr.ResourceId,
                  rr.MINPlannedStart,
                  rr.MAXPlannedFinish,
                  (rh.HoursPerDay * wg.PercentAvailableWork) / 100.00,
                  CASE
                      WHEN wg.PreventOverbookResources = 0x1
                      THEN 0x1
                      ELSE 0x0
                  END
           FROM
           (
               SELECT ResourceId,
                      MIN(PlannedStart) MINPlannedStart,
                      MAX(PlannedFinish) MAXPlannedFinish
               FROM @CommitedItems
               GROUP BY ResourceId
           ) rr
           INNER JOIN WorkgroupMember wm WITH (NOLOCK) ON wm.ResourceId = rr.ResourceId
                                                          AND wm.Historical = 0x0
           INNER JOIN Workgroup wg WITH (NOLOCK) ON wg.WorkgroupId = wm.WorkgroupId
                                                    AND (wg.PreventOverbookResources = 0x1
                                                         OR wg.WarnOverbookResources = 0x1)
           CROSS APPLY dbo.FT_GetResourceCapacityPerDay(rr.ResourceId, 0x0) rh;
    IF EXISTS
    (
        SELECT TOP 1 1
        FROM @Resources
    )
        BEGIN 
            --		-- Task assignments
            INSERT INTO @CommitedItems
            (ResourceId,
             EntityId,
             ParentEntityId,
             TaskIdentity,
             EntityType,
             PlannedStart,
             PlannedFinish,
             RSWItem,
             Visible,
             MAXID
            )
                   SELECT ta.ResourceId,
                          ta.TaskAssignmentId,
                          p.ProjectId,
                          t.TaskIdentity,
                          @Assignment,
                          ta.PlannedStart,
                          ta.PlannedFinish,
                          0x0,
                          0x0,
                          tt.MAXID
                   FROM @Resources rr
                        INNER JOIN TaskAssignment ta WITH (NOLOCK) ON ta.ResourceId = rr.ResourceId
                                                                      AND ta.Deleted = 0x0
                                                                      AND ta.PlannedHours > 0
                                                                      AND rr.EndPeriod >= ta.PlannedStart
                                                                      AND rr.StartPeriod <= ta.PlannedFinish
                                                                      AND ISNULL(ta.TaskStatus, '') <> 'C'
                        INNER JOIN Tasks t WITH (NOLOCK) ON t.TaskId = ta.TaskId
                        INNER JOIN Project p WITH (NOLOCK) ON p.ProjectId = t.ProjectId
                        INNER JOIN ScenarioCommittedStatus sc WITH (NOLOCK) ON sc.Type = 'PRJ'
                                                                               AND sc.Subtype = ''
                                                                               AND p.ProjectStatus = sc.StatusCode
                                                                               AND sc.SoftBooked = ta.SoftBooked
                                                                               AND sc.Committed = 0x1
                        CROSS APPLY
                   (
                       SELECT MAX(ID) MAXID
                       FROM DemandItems di WITH (NOLOCK)
                       WHERE di.EntityId = ta.TaskAssignmentId
                   ) tt
                   WHERE NOT EXISTS
                   (
                       SELECT TOP 1 1
                       FROM @CommitedItems sc
                       WHERE ta.TaskAssignmentId = sc.EntityId
                   );

            ---- Project Team 
            INSERT INTO @CommitedItems
            (ResourceId,
             EntityId,
             ParentEntityId,
             EntityType,
             PlannedStart,
             PlannedFinish,
             RSWItem,
             Visible,
             MAXID
            )
                   SELECT pt.ResourceId,
                          pt.ProjectTeamId,
                          p.ProjectId,
                          @ProjectTeam,
                          pt.StartDate,
                          pt.FinishDate,
                          0x0,
                          0x0,
                          tt.MAXID
                   FROM @Resources rr
                        INNER JOIN ProjectTeam pt WITH (NOLOCK) ON pt.ResourceId = rr.ResourceId
                                                                   AND rr.EndPeriod >= pt.StartDate
                                                                   AND rr.StartPeriod <= pt.FinishDate
                                                                   AND pt.Deleted = 0x0
                                                                   AND pt.DemandHours > 0
                        INNER JOIN Project p WITH (NOLOCK) ON p.ProjectId = pt.ProjectId
                        INNER JOIN Engagement e WITH (NOLOCK) ON p.EngagementId = e.EngagementId
                                                                 AND e.AllowPrjResourceRequest = 1
                        INNER JOIN BillingOfficeInvoiceDefaults bo WITH (NOLOCK) ON bo.BillingOfficeId = e.BillingOfficeId
                                                                                    AND bo.RestrictTaskAssignments = 1
                        INNER JOIN ScenarioCommittedStatus sc WITH (NOLOCK) ON p.ProjectStatus = sc.StatusCode
                                                                               AND sc.[Type] = 'PRT'
                                                                               AND sc.SoftBooked = pt.SoftBooked
                                                                               AND sc.Committed = 0x1
                        CROSS APPLY
                   (
                       SELECT MAX(ID) MAXID
                       FROM DemandProjectTeams dp WITH (NOLOCK)
                       WHERE dp.ProjectTeamId = pt.ProjectTeamId
                   ) tt
                   WHERE NOT EXISTS
                   (
                       SELECT TOP 1 1
                       FROM @CommitedItems sc
                       WHERE pt.ProjectTeamId = sc.EntityId
                   );
			

            ---- Projected resources 
            INSERT INTO @CommitedItems
            (ResourceId,
             EntityId,
             ParentEntityId,
             EntityType,
             PlannedStart,
             PlannedFinish,
             RSWItem,
             Visible,
             MAXID
            )
                   SELECT pr.ResourceId,
                          pr.ProjectedResourceId,
                          e.EngagementId,
                          @ProjectedResource,
                          pr.StartDate,
                          pr.FinishDate,
                          0x0,
                          0x0,
                          tt.MAXID
                   FROM @Resources rr
                        INNER JOIN ProjectedResources pr WITH (NOLOCK) ON pr.ResourceId = rr.ResourceId
                                                                          AND rr.EndPeriod >= pr.StartDate
                                                                          AND rr.StartPeriod <= pr.FinishDate
                        INNER JOIN Engagement e WITH (NOLOCK) ON e.EngagementId = pr.EngagementId
                                                                 AND pr.TaskCreated = 0x0
                                                                 AND ISNULL(pr.EstimatedHours, 0) > 0
                        INNER JOIN ScenarioCommittedStatus sc WITH (NOLOCK) ON e.EngagementStatus = sc.StatusCode
                                                                               AND sc.SoftBooked = pr.SoftBooked
                                                                               AND sc.[Type] = 'ENG'
                                                                               AND sc.Committed = 0x1
                        CROSS APPLY
                   (
                       SELECT MAX(ID) MAXID
                       FROM DemandProjectedResources dp WITH (NOLOCK)
                       WHERE dp.ProjectedResourceId = pr.ProjectedResourceId
                   ) tt
                   WHERE NOT EXISTS
                   (
                       SELECT TOP 1 1
                       FROM @CommitedItems sc
                       WHERE pr.ProjectedResourceId = sc.EntityId
                   );


            -- request demand
            INSERT INTO @CommitedItems
            (ResourceId,
             EntityId,
             ParentEntityId,
             EntityType,
             PlannedStart,
             PlannedFinish,
             RSWItem,
             Visible,
             MAXID
            )
                   SELECT rd.ResourceId,
                          rd.RequestDemandId,
                          rq.RequestId,
                          @RequestDemand,
                          rd.StartDate,
                          rd.EndDate,
                          0x0,
                          0x0,
                          tt.MAXID
                   FROM @Resources rr
                        INNER JOIN RequestDemand rd WITH (NOLOCK) ON rd.ResourceId = rr.ResourceId
                                                                     AND rr.EndPeriod >= rd.StartDate
                                                                     AND rr.StartPeriod <= rd.EndDate
                                                                     AND rd.Effort > 0
                        INNER JOIN Request rq WITH (NOLOCK) ON rq.RequestId = rd.RequestId
                        INNER JOIN ScenarioCommittedStatus sc WITH (NOLOCK) ON sc.[Type] = 'REQ'
                                                                               AND sc.SubType = rq.RequestType
                                                                               AND sc.StatusCode = rq.RequestStatus
                                                                               AND sc.SoftBooked = rd.SoftBooked
                                                                               AND sc.Committed = 0x1
                        CROSS APPLY
                   (
                       SELECT MAX(ID) MAXID
                       FROM DemandRequestItems dp WITH (NOLOCK)
                       WHERE dp.RequestDemandId = rd.RequestDemandId
                   ) tt
                   WHERE NOT EXISTS
                   (
                       SELECT TOP 1 1
                       FROM @CommitedItems sc
                       WHERE rd.RequestDemandId = sc.EntityId
                   );


            -- Services
            INSERT INTO @CommitedItems
            (ResourceId,
             EntityId,
             ParentEntityId,
             EntityType,
             PlannedStart,
             PlannedFinish,
             RSWItem,
             Visible,
             MAXID
            )
                   SELECT os.ResourceId,
                          os.ServicesId,
                          o.OpportunityId,
                          @Service,
                          os.StartDate,
                          os.EndDate,
                          0x0,
                          0x0,
                          tt.MAXID
                   FROM Opportunity o WITH (NOLOCK)
                        INNER JOIN OpportunityServices os WITH (NOLOCK) ON os.OpportunityId = o.OpportunityId
                                                                           AND o.Deleted = 0x0
                        INNER JOIN ScenarioCommittedStatus sc WITH (NOLOCK) ON CAST(o.Status AS VARCHAR(38)) = sc.StatusCode
                                                                               AND sc.[Type] = 'OPP'
                                                                               AND sc.Committed = 0x1
                        INNER JOIN @Resources rr ON os.ResourceId = rr.ResourceId
                                                    AND rr.EndPeriod >= os.StartDate
                                                    AND rr.StartPeriod <= os.EndDate
                                                    AND os.EstimatedTime > 0
                        CROSS APPLY
                   (
                       SELECT MAX(ID) MAXID
                       FROM DemandServices ds WITH (NOLOCK)
                       WHERE ds.ServiceId = os.ServicesId
                   ) tt
                   WHERE NOT EXISTS
                   (
                       SELECT TOP 1 1
                       FROM @CommitedItems sc
                       WHERE os.ServicesId = sc.EntityId
                   );
				

            ---Calendar
            INSERT INTO @CommitedItems
            (ResourceId,
             EntityId,
             EntityType,
             PlannedHours,
             PlannedStart,
             PlannedFinish,
             RSWItem,
             Visible
            )
                   SELECT ra.ResourceId,
                          ra.AvailabilityId,
                          @Calendar,
                          CASE
                              WHEN ra.FullDay = 0
                              THEN(CAST(DATEDIFF(ss, ra.StartTime, ra.EndTime) AS DECIMAL) / 3600)
                              ELSE ra.ConversionToDay
                          END,
                          ra.ResourceAvailabilityDate,
                          ra.EndDate,
                          0x0,
                          0x0
                   FROM @Resources rr
                        INNER JOIN ResourceAvailability ra WITH (NOLOCK) ON ra.ResourceId = rr.ResourceId
                                                                            AND ra.TaskId IS NULL
                                                                            AND rr.EndPeriod >= ra.ResourceAvailabilityDate
                                                                            AND rr.StartPeriod <= ra.EndDate
                                                                            AND ra.NonWorkingDay = 0
                        INNER JOIN ScenarioCommittedStatus sc WITH (NOLOCK) ON CAST(ra.Flexible AS VARCHAR(1)) = sc.StatusCode
                                                                               AND sc.[Type] = 'CAL'
                                                                               AND sc.Committed = 0x1
                   WHERE NOT EXISTS
                   (
                       SELECT TOP 1 1
                       FROM @CommitedItems sc
                       WHERE ra.AvailabilityId = sc.EntityId
                   );
            INSERT INTO @ResourceBoundaries
            (ResourceId,
             StartDate,
             EndDate
            )
                   SELECT ResourceId,
                          MIN(PlannedStart),
                          MAX(PlannedFinish)
                   FROM @CommitedItems
                   WHERE EntityType = @Calendar
                         AND RSWItem = 0x0
                         AND PlannedHours > 0
                   GROUP BY ResourceId;
            INSERT INTO @RSW_NonWorkingDays
            (ResourceId,
             NonWorkingDate
            )
                   SELECT rb.ResourceId,
                          rnw.NonWorkingDate
                   FROM @ResourceBoundaries rb
                        INNER JOIN ResourceNonWorkingDays rnw WITH (NOLOCK) ON rb.ResourceId = rnw.ResourceId
                                                                               AND rnw.NonWorkingDate BETWEEN rb.StartDate AND rb.EndDate
                                                                               AND rnw.NonWorkingDate >= @CurrentDate;
            INSERT INTO @ResourceCommittedEffort
            (ResourceId,
             DemandDate,
             Effort
            )
                   SELECT tt.ResourceId,
                          tt.DemandDate,
                          SUM(tt.Effort)
                   FROM
                   (
                       -- Items in RSW 
                       SELECT cc.ResourceId,
                              rdd.DemandDate,
                              rdd.Effort / cc.ConversionToDay Effort
                       FROM @CommitedItems cc
                            INNER JOIN [~ResourceDemandDailyDistribution] rdd ON rdd.EntityId = cc.EntityId
                       WHERE cc.RSWItem = 0x1
                             AND rdd.DemandDate >= @CurrentDate

                       -- Items outside RSW
                       UNION ALL 
                       -- TaskAssignment
                       SELECT rr.ResourceId,
                              dd.DemandDate,
                              dd.DemandHours
                       FROM @Resources rr
                            INNER JOIN @CommitedItems cc ON cc.ResourceId = rr.ResourceId
                            INNER JOIN DailyDistribution dd ON cc.MAXID = dd.Id
                                                               AND dd.DemandDate BETWEEN rr.StartPeriod AND rr.Endperiod
                                                               AND dd.DemandDate >= @CurrentDate
                       WHERE cc.RSWItem = 0x0
                             AND cc.EntityType = @Assignment
                       UNION ALL
                       -- Project Team 
                       SELECT rr.ResourceId,
                              dd.DemandDate,
                              dd.DemandHours
                       FROM @Resources rr
                            INNER JOIN @CommitedItems cc ON cc.ResourceId = rr.ResourceId
                            INNER JOIN ProjectTeamsDailyDistribution dd ON cc.MAXID = dd.Id
                                                                           AND dd.DemandDate BETWEEN rr.StartPeriod AND rr.Endperiod
                                                                           AND dd.DemandDate >= @CurrentDate
                       WHERE cc.RSWItem = 0x0
                             AND cc.EntityType = @ProjectTeam
                       UNION ALL 
                       -- Projected Resources 
                       SELECT rr.ResourceId,
                              dd.DemandDate,
                              dd.DemandHours
                       FROM @Resources rr
                            INNER JOIN @CommitedItems cc ON cc.ResourceId = rr.ResourceId
                            INNER JOIN ProjectedResourcesDailyDistribution dd ON cc.MAXID = dd.Id
                                                                                 AND dd.DemandDate BETWEEN rr.StartPeriod AND rr.Endperiod
                                                                                 AND dd.DemandDate >= @CurrentDate
                       WHERE cc.RSWItem = 0x0
                             AND cc.EntityType = @ProjectedResource
                       UNION ALL 
                       -- Services 
                       SELECT rr.ResourceId,
                              dd.DemandDate,
                              dd.DemandHours
                       FROM @Resources rr
                            INNER JOIN @CommitedItems cc ON cc.ResourceId = rr.ResourceId
                            INNER JOIN ServicesDailyDistribution dd ON cc.MAXID = dd.Id
                                                                       AND dd.DemandDate BETWEEN rr.StartPeriod AND rr.Endperiod
                                                                       AND dd.DemandDate >= @CurrentDate
                       WHERE cc.RSWItem = 0x0
                             AND cc.EntityType = @Service
                       UNION ALL 
                       -- Request Deamnd 
                       SELECT rr.ResourceId,
                              dd.DemandDate,
                              dd.DemandHours
                       FROM @Resources rr
                            INNER JOIN @CommitedItems cc ON cc.ResourceId = rr.ResourceId
                            INNER JOIN RequestDemandDailyDistribution dd ON cc.MAXID = dd.Id
                                                                            AND dd.DemandDate BETWEEN rr.StartPeriod AND rr.Endperiod
                                                                            AND dd.DemandDate >= @CurrentDate
                       WHERE cc.RSWItem = 0x0
                             AND cc.EntityType = @RequestDemand
                       UNION ALL 
                       --- Calendar 
                       SELECT cc.ResourceId,
                              wd.WorkingDate,
                              cc.PlannedHours
                       FROM @Resources rr
                            INNER JOIN @CommitedItems cc ON cc.ResourceId = rr.ResourceId
                            INNER JOIN WorkingDays wd WITH (NOLOCK) ON wd.WorkingDate BETWEEN cc.PlannedStart AND cc.PlannedFinish
                                                                       AND wd.WorkingDate BETWEEN rr.StartPeriod AND rr.Endperiod
                                                                       AND wd.WorkingDate >= @CurrentDate
                                                                       AND NOT EXISTS
                       (
                           SELECT TOP 1 1
                           FROM @RSW_NonWorkingDays rn
                           WHERE rn.ResourceId = cc.ResourceId
                                 AND wd.WorkingDate = rn.NonWorkingDate
                       )
                       WHERE cc.EntityType = @Calendar
                             AND cc.RSWItem = 0x0
                             AND cc.PlannedHours > 0
                   ) tt
                   GROUP BY tt.ResourceId,
                            tt.DemandDate;
            UPDATE @CommitedItems
              SET
                  FailureType = CASE
                                    WHEN rr.PreventOverbookResources = 0x1
                                    THEN @Failure
                                    ELSE @Warning
                                END,
                  ErrorCode = @ResOverBooked,
                  Name = r.Name
            FROM @Resources rr
                 INNER JOIN Resources r WITH (NOLOCK) ON r.ResourceId = rr.ResourceId
                 INNER JOIN @CommitedItems ci ON ci.ResourceId = rr.ResourceId
                                                 AND ci.RSWItem = 0x1
                 INNER JOIN ErrorCodes er WITH (NOLOCK) ON er.ErrorCode = @ResOverBooked
            WHERE EXISTS
            (
                SELECT TOP 1 1
                FROM @ResourceCommittedEffort rc
                     INNER JOIN [~ResourceDemandDailyDistribution] rdd WITH (NOLOCK) ON rdd.EntityId = ci.EntityId
                WHERE rc.ResourceId = rr.ResourceId
                      AND rc.Effort > rr.HoursPerDay
                      AND rc.DemandDate >= @CurrentDate
                      AND rc.DemandDate = rdd.DemandDate
            );
        END;
    IF EXISTS
    (
        SELECT TOP 1 1
        FROM @CommitedItems
        WHERE ErrorCode > 0
              AND RSWItem = 0x1
              AND Visible = 0x0
    )
        BEGIN
            INSERT INTO @CommitedItems
            (ResourceId,
             Id,
             EntityId,
             ParentEntityId,
             TaskIdentity,
             EntityType,
             PlannedStart,
             PlannedFinish,
             RSWItem,
             Visible,
             ConversionToDay
            )
                   SELECT rdi.Resource_Name_Id,
                          rdi.Id,
                          rdi.Item_Name_Id,
                          rdi.Entity_Name_Id,
                          ISNULL(t.TaskIdentity, 0),
                          rdi.EntityType,
                          rdi.Item_PlannedStart,
                          rdi.Item_PlannedFinish,
                          0x1,
                          0x1,
                          CASE
                              WHEN @PNDUnit = 'H'
                                   OR rdi.ConversionToDay = 0
                              THEN 1
                              ELSE rdi.ConversionToDay
                          END
                   FROM [~ResourceDemandItems] rdi WITH (NOLOCK)
                        LEFT JOIN Tasks t WITH (NOLOCK) ON rdi.TaskId = t.TaskId
                   WHERE rdi.UserAction IN(@Insert, @Update)
                        AND rdi.SystemAction <> @Delete
                        AND rdi.Item_Committed = 0x0
                        AND NOT EXISTS
                   (
                       SELECT TOP 1 1
                       FROM @CommitedItems ci
                       WHERE ci.EntityId = rdi.Item_Name_Id
                   );


            -- dependencies
            UPDATE @CommitedItems
              SET
                  ID = tt.ID,
                  EntityId = tt.EntityId
            FROM @CommitedItems ci
                 INNER JOIN TaskRelation tr WITH (NOLOCK) ON tr.TaskIdentity = ci.TaskIdentity
                 CROSS APPLY
            (
                SELECT TOP 1 ci2.ID,
                             ci2.EntityId
                FROM @CommitedItems ci2
                     INNER JOIN TaskRelation tr2 WITH (NOLOCK) ON tr2.TaskIdentity = ci2.TaskIdentity
                WHERE ci2.RSWItem = 0x1
                      AND ci2.Visible = 0x1
                      AND ci2.Changed = 0x1
                      AND ci2.EntityType = @Assignment
                      AND tr2.GroupId = tr.GroupId
                      AND '.'+tr.TaskStructure+'.' LIKE '%.'+CAST(tr2.Taskidentity AS VARCHAR(10))+'.%' ORDER BY ci2.ErrorCode,
                                                                                                                 ci2.Id
            ) tt
            WHERE ci.EntityType = @Assignment
                  AND ci.RSWItem = 0x1
                  AND ci.Visible = 0x0
                  AND ci.ErrorCode > 0;

            -- project team
            UPDATE @CommitedItems
              SET
                  ID = tt.ID,
                  EntityId = tt.EntityId
            FROM @CommitedItems ci
                 CROSS APPLY
            (
                SELECT TOP 1 ci2.ID,
                             ci2.EntityId
                FROM @CommitedItems ci2
                WHERE ci2.RSWItem = 0x1
                      AND ci2.Visible = 0x1
                      AND ci2.Changed = 0x1
                      AND ci2.EntityType IN(@Assignment, @ProjectTeam)
                AND ci.ResourceId = ci2.ResourceId
                AND ci.ParentEntityId = ci2.ParentEntityId ORDER BY ci2.ErrorCode,
                                                                    ci2.Id
            ) tt
            WHERE ci.EntityType = @ProjectTeam
                  AND ci.RSWItem = 0x1
                  AND ci.Visible = 0x0
                  AND ci.ErrorCode > 0;
        END;
    SELECT DISTINCT
           Id,
           EntityId,
           FailureType,
           ErrorCode,
           Name
    FROM @CommitedItems
    WHERE ErrorCode > 0;
    SET NOCOUNT OFF;
END;";

        /// <summary>
        /// This is the only dependency and the only state the repository holds. It is set once in
        /// the constructor, and each Get call uses it to create both the transaction scope and the
        /// connection, so no query state carries over between calls.
        /// </summary>
        private readonly IConnectionProvider _connectionProvider;

        /// <summary>
        /// The argument check runs before the assignment, so the field is set only after that check
        /// has returned for the given provider.
        /// </summary>
        public ResourceLevelingValidatorRepository(IConnectionProvider connectionProvider)
        {
            ObjectExtensions.ArgumentIsNotNull(connectionProvider, nameof(connectionProvider));
            _connectionProvider = connectionProvider;
        }

        public IEnumerable<ResourceDemandModel> Get(IExecutionContext executionContext)
        {
            // This check must come before the ResourceId read on the next line, which dereferences
            // the context.
            ObjectExtensions.ArgumentIsNotNull(executionContext, nameof(executionContext));
            // A context whose ResourceId equals default(Guid) is rejected here, before any
            // transaction scope or connection is created. The id is the value passed into query
            // preparation below, together with AlbezoEntity.Resource and true.
            if (executionContext.ResourceId == default(Guid))
            {
                throw new ArgumentOutOfRangeException(nameof(executionContext.ResourceId));
            }
            // The scope is requested with TransactionScopeOption.Suppress, which under
            // System.Transactions means the work inside does not enlist in any ambient transaction
            // of the caller. The async-flow option Suppress keeps the ambient transaction from
            // flowing across async continuations. Together with the NOLOCK hints throughout the
            // batch, the reads do not take shared locks and may see rows that other sessions have
            // not yet committed.
            using (var s = _connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
            {
                // The connection is disposed when this block ends. Because ToList materializes
                // every model before the return leaves the block, disposal happens only after all
                // rows have been read.
                using (var c = _connectionProvider.GetConnection())
                {
                    // With buffered: true, Dapper reads every row into memory before Select runs.
                    // ToList then builds the models while the connection is still open. Rows come
                    // back as dynamic objects, so each column is cast explicitly: ErrorCode comes
                    // from an INT column, FailureType from a TINYINT column widened to int, and
                    // Name from an NVARCHAR column. The attributes are added through a collection
                    // initializer on the model's Attributes. An empty result set, as when leveling
                    // is disabled or no resource is overbooked, yields an empty list rather than
                    // null.
                    return c.Query(TempDbUtility.ParseQueryForTempDb(ValidateResourceLeveling, executionContext.ResourceId, AlbezoEntity.Resource, true), buffered: true)
                        .Select(x => new ResourceDemandModel { Id = x.Id, Attributes = { { "ErrorCode", (int)x.ErrorCode }, { "FailureType", (int)x.FailureType }, { "Name", (string)x.Name } } }).ToList();
                }
            }
        }
    }
}
