/*
 * Runs one T-SQL batch that validates pending resource-scheduling changes to project teams and
 * task assignments, and turns the batch's failure rows into ResourceDemandModel objects. The batch
 * only does work for projects whose engagement allows project-team resource requests and whose
 * billing office restricts task assignments; for any other input it returns no rows. While it
 * runs, it rebalances team demand against assignment effort. It also rewrites team demand hours
 * and daily distributions in the tilde-prefixed work tables, so a call changes data as well as
 * returning a result. Get is the single entry point, and it runs the batch outside any ambient
 * transaction on a connection taken from the provider.
 */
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

namespace Albezo.BusinessServices.Repositories.ResourceScheduling
{
	/// <summary>
	/// Holds no state beyond its connection provider, so one instance can serve repeated Get calls.
	/// Each call runs the whole batch from the start, and the batch first empties
	/// [~RSWDependencyProjectTeams], so rows written to that table by an earlier call are not kept.
	/// </summary>
	public class ProjectTeamValidatorRepository : IProjectTeamValidatorRepository
	{
		/// <summary>
		/// Reads the planning unit from [~RSWSettings]. When the unit is 'D', day columns replace
		/// hour columns and the demand-hours error code is swapped. The batch gathers team and
		/// assignment rows for every project/resource pair touched by a pending change, plus their
		/// unchanged siblings. Adjacent or overlapping team periods merge into windows: teams on
		/// days 1–10 and 11–20 of a month give one window, days 1–20. Any assignment of a
		/// non-exempt resource that does not fit inside a window fails. Where several teams share a
		/// pair, daily assignment effort is split over the teams by their share of the estimate.
		/// </summary>
		private const string ValidateProjectTeams = @"
BEGIN
    SET NOCOUNT ON;
    DECLARE @Update CHAR(1)= 'U', @Insert CHAR(1)= 'I', @NoChange CHAR(1)= '', @Calendar CHAR(3)= 'CAL', @Engagement CHAR(3)= 'ENG', @Service CHAR(3)= 'OPP', @Assignment CHAR(3)= 'PRJ', @ProjectTeam CHAR(3)= 'PRT', @RequestDemand CHAR(3)= 'REQ', @Resource CHAR(3)= 'RES', @NullID UNIQUEIDENTIFIER= '00000000-0000-0000-0000-000000000000', @TempCount INT= 0, @Max INT= 0, @TaskIdentity INT, @PNDUnit CHAR(1), @ProjectTeamId UNIQUEIDENTIFIER, @EstimatedHours NUMERIC(12, 5), @DemandHours NUMERIC(12, 5), @PreviosDemandHours NUMERIC(12, 5), @DemandDifference NUMERIC(12, 5), @FloorConverter INT= 100000, @Failure TINYINT= 0;
    DECLARE @ProjectTeamErr INT= 106, @ProjTeamDemandHours INT= 116, @NewResourceRequestRequired INT= 125, @UpdateResourceRequestRequired INT= 126;
    DECLARE @Failures TABLE
    (ID             INT IDENTITY, 
     RSWID          INT DEFAULT 0, 
     RSWEntityId    UNIQUEIDENTIFIER DEFAULT '00000000-0000-0000-0000-000000000000', 
     FailureType    TINYINT, 
     ErrorCode      INT, 
     ResourceId     UNIQUEIDENTIFIER, 
     Name           NVARCHAR(255) DEFAULT '', 
     EntityId       UNIQUEIDENTIFIER DEFAULT '00000000-0000-0000-0000-000000000000', 
     ParentEntityId UNIQUEIDENTIFIER DEFAULT '00000000-0000-0000-0000-000000000000', 
     EntityType     VARCHAR(3)
    );
    DECLARE @RequestRestrictions TABLE
    (EngagementId       UNIQUEIDENTIFIER, 
     ProjectId          UNIQUEIDENTIFIER, 
     ProjectTeamRequest BIT DEFAULT 0x0
    );
    DECLARE @TaskAssignment TABLE
    (ProjectId        UNIQUEIDENTIFIER, 
     TaskId           UNIQUEIDENTIFIER, 
     TaskAssignmentId UNIQUEIDENTIFIER, 
     ResourceId       UNIQUEIDENTIFIER, 
     PlannedStart     DATETIME, 
     PlannedFinish    DATETIME, 
     PlannedHours     NUMERIC(12, 5), 
     UserAction       CHAR(1), 
     Visible          BIT
    );
    DECLARE @ProjectTeams TABLE
    (RSWID                   INT DEFAULT 0, 
     ProjectId               UNIQUEIDENTIFIER, 
     ProjectTeamId           UNIQUEIDENTIFIER, 
     ResourceId              UNIQUEIDENTIFIER, 
     EstimatedHours          NUMERIC(12, 5), 
     DemandHours             NUMERIC(12, 5), 
     PlannedStart            DATETIME, 
     PlannedFinish           DATETIME, 
     UserAction              CHAR(1), 
     Visible                 BIT, 
     ResourceRequestRequired BIT DEFAULT 0, 
     Redistribute            BIT DEFAULT 0x0, 
     WorkingDays             INT DEFAULT 0, 
     NonWorkingDays          INT DEFAULT 0, 
     LastDate                DATETIME, 
     LastDateValue           NUMERIC(12, 5) DEFAULT 0, 
     RegularDateValue        NUMERIC(12, 5) DEFAULT 0, 
     PTCount                 TINYINT DEFAULT 1
    );
    DECLARE @ProcessProjectTeam TABLE
    (ProjectId  UNIQUEIDENTIFIER, 
     ResourceId UNIQUEIDENTIFIER, 
     StartDate  DATE, 
     FinishDate DATE
    );
    DECLARE @RecalculateProjectTeam TABLE
    (PTID       INT IDENTITY, 
     ProjectId  UNIQUEIDENTIFIER, 
     ResourceId UNIQUEIDENTIFIER, 
     StartDate  DATETIME, 
     FinishDate DATETIME, 
     Recalc     BIT DEFAULT 0, 
     Diff       NUMERIC(12, 5) DEFAULT 0
    );
    DECLARE @ProjectTeamBalance TABLE
    (PTBalanceId     INT IDENTITY, 
     PTID            INT DEFAULT 0, 
     ProjectTeamId   UNIQUEIDENTIFIER, 
     ProjectId       UNIQUEIDENTIFIER, 
     ResourceId      UNIQUEIDENTIFIER, 
     EstimateHours   NUMERIC(12, 5) DEFAULT 0, 
     AssignmentHours NUMERIC(12, 5) DEFAULT 0, 
     AssignmentDiff  NUMERIC(12, 5) DEFAULT 0
    );
    DECLARE @Balance TABLE
    ([Type]               VARCHAR(3), 
     ProjectId            UNIQUEIDENTIFIER, 
     ResourceId           UNIQUEIDENTIFIER, 
     SubItemId            UNIQUEIDENTIFIER, 
     ResDate              DATETIME, 
     EstimatedHours       NUMERIC(12, 5) DEFAULT 0, 
     AssignmentHours      NUMERIC(12, 5) DEFAULT 0, 
     TotalAssignmentHours NUMERIC(12, 5) DEFAULT 0, 
     TotalDeductedHours   NUMERIC(12, 5) DEFAULT 0
    );
    DECLARE @ProjectTeamDiff TABLE
    (ProjectId  UNIQUEIDENTIFIER, 
     ResourceId UNIQUEIDENTIFIER, 
     Diff       NUMERIC(12, 5) DEFAULT 0
    );
    DECLARE @ProjectTeamOrder TABLE
    (ID            INT IDENTITY, 
     ProjectTeamId UNIQUEIDENTIFIER
    );
    DECLARE @Resources TABLE
    (ResourceId      UNIQUEIDENTIFIER, 
     StartDate       DATETIME, 
     EndDate         DATETIME, 
     ConversionToDay NUMERIC(5, 3) DEFAULT 1
     PRIMARY KEY(ResourceId)
    );
    DECLARE @NonWorkingDays TABLE
    (ResourceId     UNIQUEIDENTIFIER, 
     NonWorkingDate DATETIME
    );
    SELECT @PNDUnit = PNDUnit
    FROM [~RSWSettings] WITH(NOLOCK);
    IF @PNDUnit = 'D'
        SET @ProjTeamDemandHours = 162;
    DELETE [~RSWDependencyProjectTeams];
    INSERT INTO @RequestRestrictions
    (EngagementId, 
     ProjectId, 
     ProjectTeamRequest
    )
           SELECT p.EngagementId, 
                  p.ProjectId, 
                  0x1
           FROM
           (
               SELECT rdi.Entity_Name_Id ProjectId
               FROM [~ResourceDemandItems] rdi WITH(NOLOCK)
               WHERE((EntityType = @ProjectTeam)
                     OR EntityType = @Assignment)
                    AND (UserAction = @Update
                         OR UserAction = @Insert)
               UNION
               SELECT t.ProjectId
               FROM [~RSWDependencyAssignments] rda WITH(NOLOCK)
                    INNER JOIN Tasks t WITH(NOLOCK) ON rda.Taskid = t.Taskid
               WHERE rda.Changed = 0x1
           ) t
           INNER JOIN Project p WITH(NOLOCK) ON t.ProjectId = p.ProjectId
           INNER JOIN Engagement e WITH(NOLOCK) ON e.EngagementId = p.EngagementId
           INNER JOIN BillingOfficeInvoiceDefaults bo WITH(NOLOCK) ON bo.BillingOfficeId = e.BillingOfficeId
                                                                      AND bo.RestrictTaskAssignments = 0x1
                                                                      AND e.AllowPrjResourceRequest = 0x1;
    IF EXISTS
    (
        SELECT TOP 1 1
        FROM @RequestRestrictions
        WHERE ProjectTeamRequest = 0x1
    )  --- project team request validation ---
        BEGIN

            -- assignment changed in RSW
            INSERT INTO @TaskAssignment
            (ProjectId, 
             TaskId, 
             TaskAssignmentId, 
             ResourceId, 
             PlannedStart, 
             PlannedFinish, 
             PlannedHours, 
             UserAction, 
             Visible
            )
                   SELECT rdi.Entity_Name_Id, 
                          rdi.TaskId, 
                          rdi.Item_Name_Id, 
                          rdi.Resource_Name_Id, 
                          rdi.Item_PlannedStart, 
                          rdi.Item_PlannedFinish, 
                          rdi.Item_PlannedHours, 
                          rdi.UserAction, 
                          0x1
                   FROM @RequestRestrictions rr
                        INNER JOIN [~ResourceDemandItems] rdi WITH(NOLOCK) ON rdi.Entity_Name_Id = rr.ProjectId
                   WHERE rr.ProjectTeamRequest = 0x1
                         AND rdi.UserAction IN(@Insert, @Update)
                        AND rdi.EntityType = @Assignment;
            INSERT INTO @TaskAssignment
            (ProjectId, 
             TaskId, 
             TaskAssignmentId, 
             ResourceId, 
             PlannedStart, 
             PlannedFinish, 
             PlannedHours, 
             UserAction, 
             Visible
            )
                   SELECT ta.ProjectId, 
                          ta.TaskId, 
                          ta.TaskAssignmentId, 
                          ta.ResourceId, 
                          rda.PlannedStart, 
                          rda.PlannedFinish,
                          CASE
                              WHEN @PNDUnit = 'H'
                              THEN ta.PlannedHours
                              ELSE ta.PlannedDays
                          END, 
                          @Update, 
                          0x0
                   FROM [~RSWDependencyAssignments] rda WITH(NOLOCK)
                        INNER JOIN TaskAssignment ta WITH(NOLOCK) ON rda.AssignmentId = ta.TaskAssignmentId
                        INNER JOIN @RequestRestrictions rr ON ta.ProjectId = rr.ProjectId
                   WHERE rr.ProjectTeamRequest = 0x1
                         AND rda.Changed = 0x1;

            ---- project teams changed in RSW
            INSERT INTO @ProjectTeams
            (RSWID, 
             ProjectId, 
             ProjectTeamId, 
             ResourceId, 
             PlannedStart, 
             PlannedFinish, 
             EstimatedHours, 
             DemandHours, 
             UserAction, 
             Visible, 
             ResourceRequestRequired
            )
                   SELECT rdi.ID, 
                          rdi.Entity_Name_Id, 
                          rdi.Item_Name_Id, 
                          rdi.Resource_Name_Id, 
                          rdi.Item_PlannedStart, 
                          rdi.Item_PlannedFinish, 
                          rdi.Item_EstimatedHours, 
                          rdi.Item_PlannedHours, 
                          rdi.UserAction, 
                          0x1,
                          CASE
                              WHEN ISNULL(r.ExemptFromResRequest, 0x0) = 0x1
                                   OR (rdi.UserAction = @Update
                                       AND rdi.Item_ResourceRequestNumber_Id = @NullID)
                              THEN 0x0
                              ELSE 0x1
                          END
                   FROM @RequestRestrictions rr
                        INNER JOIN [~ResourceDemandItems] rdi WITH(NOLOCK) ON rdi.Entity_Name_Id = rr.ProjectId
                        LEFT JOIN ProjectTeam pt WITH(NOLOCK) ON rdi.Item_Name_Id = pt.ProjectTeamId
                        LEFT JOIN Resources r WITH(NOLOCK) ON rdi.Resource_Name_Id = r.ResourceId
                   WHERE rr.ProjectTeamRequest = 0x1
                         AND rdi.UserAction IN(@Insert, @Update)
                        AND rdi.EntityType = @ProjectTeam;
            INSERT INTO @TaskAssignment
            (ProjectId, 
             TaskId, 
             TaskAssignmentId, 
             ResourceId, 
             PlannedStart, 
             PlannedFinish, 
             PlannedHours, 
             UserAction, 
             Visible
            )
                   SELECT ta.ProjectId, 
                          ta.TaskId, 
                          ta.TaskAssignmentId, 
                          ta.ResourceId, 
                          ta.PlannedStart, 
                          ta.PlannedFinish,
                          CASE
                              WHEN @PNDUnit = 'H'
                              THEN ta.PlannedHours
                              ELSE ta.PlannedDays
                          END, 
                          @NoChange,
                          CASE
                              WHEN rdi.Item_Name_Id IS NULL
                              THEN 0x0
                              ELSE 0x1
                          END
                   FROM @RequestRestrictions rr
                        INNER JOIN TaskAssignment ta WITH(NOLOCK) ON ta.ProjectId = rr.ProjectId
                                                                     AND ta.Deleted = 0x0
                        LEFT JOIN [~ResourceDemandItems] rdi WITH(NOLOCK) ON ta.TaskAssignmentId = rdi.Item_Name_Id
                   WHERE rr.ProjectTeamRequest = 0x1
                         AND EXISTS
                   (
                       SELECT TOP 1 1
                       FROM @ProjectTeams pt
                       WHERE ta.ProjectId = pt.ProjectId
                             AND ta.ResourceId = pt.ResourceId
                       UNION ALL
                       SELECT TOP 1 1
                       FROM @TaskAssignment ta1
                       WHERE ta.ProjectId = ta1.ProjectId
                             AND ta.ResourceId = ta1.ResourceId
                   )
                         AND NOT EXISTS
                   (
                       SELECT TOP 1 1
                       FROM @TaskAssignment tt2
                       WHERE tt2.TaskAssignmentId = ta.TaskAssignmentId
                   );
            INSERT INTO @ProjectTeams
            (ProjectId, 
             ProjectTeamId, 
             ResourceId, 
             PlannedStart, 
             PlannedFinish, 
             EstimatedHours, 
             DemandHours, 
             UserAction, 
             Visible
            )
                   SELECT pt.ProjectId, 
                          pt.ProjectTeamId, 
                          pt.ResourceId, 
                          pt.StartDate, 
                          pt.FinishDate,
                          CASE
                              WHEN @PNDUnit = 'H'
                              THEN pt.EstimatedHours
                              ELSE pt.EstimatedDays
                          END,
                          CASE
                              WHEN @PNDUnit = 'H'
                              THEN pt.DemandHours
                              ELSE pt.DemandDays
                          END, 
                          @NoChange,
                          CASE
                              WHEN rdi.Item_Name_Id IS NULL
                              THEN 0x0
                              ELSE 0x1
                          END
                   FROM @RequestRestrictions rr
                        INNER JOIN ProjectTeam pt WITH(NOLOCK) ON pt.ProjectId = rr.ProjectId
                                                                  AND pt.Deleted = 0x0
                        LEFT JOIN [~ResourceDemandItems] rdi WITH(NOLOCK) ON pt.ProjectTeamId = rdi.Item_Name_Id
                   WHERE rr.ProjectTeamRequest = 0x1
                         AND EXISTS
                   (
                       SELECT TOP 1 1
                       FROM @TaskAssignment tt
                       WHERE pt.ProjectId = tt.ProjectId
                             AND pt.ResourceId = tt.ResourceId
                       UNION
                       SELECT TOP 1 1
                       FROM @ProjectTeams pt2
                       WHERE pt.ProjectId = pt2.ProjectId
                             AND pt.ResourceId = pt2.ResourceId
                   )
                         AND NOT EXISTS
                   (
                       SELECT TOP 1 1
                       FROM @ProjectTeams pt2
                       WHERE pt2.ProjectTeamId = pt.ProjectTeamId
                   );

            --- Begin check for project team resource request 
            BEGIN
                INSERT INTO @Failures
                (RSWID, 
                 FailureType, 
                 ErrorCode, 
                 ResourceId, 
                 EntityId, 
                 ParentEntityId, 
                 EntityType
                )
                       SELECT ptt.RSWID, 
                              @Failure, 
                              @UpdateResourceRequestRequired, 
                              ptt.ResourceId, 
                              ptt.ProjectTeamId, 
                              ptt.ProjectId, 
                              @ProjectTeam
                       FROM @ProjectTeams ptt
                            INNER JOIN ProjectTeam pt WITH(NOLOCK) ON ptt.ProjectTeamId = pt.ProjectTeamId
                                                                      AND ((@PNDUnit = 'H'
                                                                            AND pt.DemandHours <> ptt.DemandHours)
                                                                           OR (@PNDUnit = 'D'
                                                                               AND pt.DemandDays <> ptt.DemandHours)
                                                                           OR pt.StartDate <> ptt.PlannedStart
                                                                           OR pt.FinishDate <> ptt.PlannedFinish)
                            INNER JOIN ErrorCodes er WITH(NOLOCK) ON ErrorCode = @UpdateResourceRequestRequired
                       WHERE ptt.UserAction = @Update
                             AND ptt.ResourceRequestRequired = 0x1;
                INSERT INTO @Failures
                (RSWID, 
                 FailureType, 
                 ErrorCode, 
                 ResourceId, 
                 EntityId, 
                 ParentEntityId, 
                 EntityType
                )
                       SELECT ptt.RSWID, 
                              @Failure, 
                              @NewResourceRequestRequired, 
                              ptt.ResourceId, 
                              ptt.ProjectTeamId, 
                              ptt.ProjectId, 
                              @ProjectTeam
                       FROM @ProjectTeams ptt
                            INNER JOIN ErrorCodes er WITH(NOLOCK) ON ErrorCode = @UpdateResourceRequestRequired
                       WHERE ptt.UserAction = @Insert
                             AND ptt.ResourceRequestRequired = 0x1;
    END;

            -- End check for project team resource  request 
            ---BEGIN check for project team boundaries 
            INSERT INTO @ProcessProjectTeam
            (ProjectId, 
             ResourceId, 
             StartDate
            )
                   SELECT DISTINCT 
                          pt.ProjectId, 
                          pt.ResourceId, 
                          pt.PlannedStart
                   FROM @ProjectTeams pt
                   WHERE NOT EXISTS
                   (
                       SELECT TOP 1 1
                       FROM @ProjectTeams pt2
                       WHERE pt2.ProjectId = pt.ProjectId
                             AND pt2.ResourceId = pt.ResourceId
                             AND pt.ProjectTeamId <> pt2.ProjectTeamId
                             AND pt.PlannedStart BETWEEN DATEADD(dd, 1, pt2.PlannedStart) AND DATEADD(dd, 1, pt2.PlannedFinish)
                   );
            INSERT INTO @ProcessProjectTeam
            (ProjectId, 
             ResourceId, 
             FinishDate
            )
                   SELECT DISTINCT 
                          pt.ProjectId, 
                          pt.ResourceId, 
                          pt.PlannedFinish
                   FROM @ProjectTeams pt
                   WHERE NOT EXISTS
                   (
                       SELECT TOP 1 1
                       FROM @ProjectTeams pt2
                       WHERE pt2.ProjectId = pt.ProjectId
                             AND pt2.ResourceId = pt.ResourceId
                             AND pt.ProjectTeamId <> pt2.ProjectTeamId
                             AND pt.PlannedFinish BETWEEN DATEADD(dd, -1, pt2.PlannedStart) AND DATEADD(dd, -1, pt2.PlannedFinish)
                   );
            UPDATE @ProcessProjectTeam
              SET 
                  FinishDate = tt.FinishDate
            FROM @ProcessProjectTeam pt
                 INNER JOIN
            (
                SELECT ProjectId, 
                       ResourceId, 
                       FinishDate
                FROM @ProcessProjectTeam pt
                WHERE pt.FinishDate IS NOT NULL
            ) tt ON pt.StartDate IS NOT NULL
                    AND pt.ProjectId = tt.ProjectId
                    AND pt.ResourceId = tt.ResourceId
                    AND tt.FinishDate >= pt.StartDate
                    AND NOT EXISTS
            (
                SELECT TOP 1 1
                FROM @ProcessProjectTeam pt2
                WHERE pt2.ProjectId = pt.ProjectId
                      AND pt2.ResourceId = pt.ResourceId
                      AND tt.FinishDate >= pt2.StartDate
                      AND pt2.StartDate > pt.StartDate
            );
            DELETE @ProcessProjectTeam
            WHERE StartDate IS NULL;
            INSERT INTO @Failures
            (FailureType, 
             ErrorCode, 
             ResourceId, 
             EntityId, 
             ParentEntityId, 
             EntityType
            )
                   SELECT @Failure, 
                          @ProjectTeamErr, 
                          ta.ResourceId, 
                          ta.TaskAssignmentId, 
                          ta.ProjectId, 
                          @Assignment
                   FROM @TaskAssignment ta
                        INNER JOIN ErrorCodes er WITH(NOLOCK) ON ErrorCode = @ProjectTeamErr
                        INNER JOIN Resources r WITH(NOLOCK) ON r.ResourceId = ta.ResourceId
                                                               AND r.ExemptFromResRequest = 0x0
                   WHERE NOT EXISTS
                   (
                       SELECT TOP 1 1
                       FROM @ProcessProjectTeam pt
                       WHERE pt.ProjectId = ta.ProjectId
                             AND pt.ResourceId = ta.ResourceId
                             AND pt.StartDate <= ta.PlannedStart
                             AND ta.PlannedFinish <= pt.FinishDate
                   );
            INSERT INTO @Resources
            (ResourceId, 
             StartDate, 
             EndDate
            )
                   SELECT pt.ResourceId, 
                          MIN(pt.PlannedStart), 
                          MAX(pt.PlannedFinish)
                   FROM @ProjectTeams pt
                   GROUP BY pt.ResourceId;
            IF @PNDUnit = 'D'
                BEGIN
                    UPDATE r
                      SET 
                          ConversionToDay = tt.ConversionToDay
                    FROM @Resources r
                         CROSS APPLY dbo.FT_ResourceConversionToDay(r.ResourceId) tt;
            END;
            UPDATE @ProjectTeams
              SET 
                  DemandHours = EstimatedHours;
            UPDATE @ProjectTeams
              SET 
                  PTCount = 2
            FROM @ProjectTeams ptr
            WHERE EXISTS
            (
                SELECT TOP 1 1 
                FROM @ProjectTeams ptr1
                WHERE ptr1.ProjectId = ptr.ProjectId
                      AND ptr1.ResourceId = ptr.ResourceId
                      AND ptr1.ProjectTeamId <> ptr.ProjectTeamId
            );
            INSERT INTO @Balance
            (Type, 
             ProjectId, 
             ResourceId, 
             SubItemId, 
             ResDate, 
             AssignmentHours
            )
                   SELECT 'PRJ', 
                          ta.ProjectId, 
                          ta.ResourceId, 
                          ta.TaskAssignmentId, 
                          da.DemandDate, 
                          da.Effort
                   FROM @TaskAssignment ta
                        INNER JOIN [~ResourceDemandItems] rdi WITH(NOLOCK) ON rdi.Item_Name_Id = ta.TaskAssignmentId
                                                                              AND rdi.UserAction IN(@Insert, @Update)
                        INNER JOIN [~ResourceDemandDailyDistribution] da WITH(NOLOCK) ON rdi.Item_Name_Id = da.EntityId
                   WHERE rdi.EntityType = @Assignment
                   UNION ALL
                   SELECT 'PRJ', 
                          ta.ProjectId, 
                          ta.ResourceId, 
                          ta.TaskAssignmentId, 
                          da.DemandDate, 
                          da.Effort
                   FROM @TaskAssignment ta
                        INNER JOIN [~RSWDependencyAssignments] rda WITH(NOLOCK) ON rda.AssignmentId = ta.TaskAssignmentId
                        INNER JOIN [~ResourceDemandDailyDistribution] da WITH(NOLOCK) ON rda.AssignmentId = da.EntityId
                   WHERE rda.Changed = 0x1
                   UNION ALL
                   SELECT 'PRJ', 
                          ta.ProjectId, 
                          ta.ResourceId, 
                          ta.TaskAssignmentId, 
                          da.DemandDate, 
                          da.DemandHours / (CASE
                                                WHEN r.ConversionToDay = 0
                                                THEN 1
                                                ELSE r.ConversionToDay
                                            END)
                   FROM @TaskAssignment tta
                        INNER JOIN Taskassignment ta WITH(NOLOCK) ON ta.TaskAssignmentId = tta.TaskAssignmentId
                                                                     AND ta.Deleted = 0x0
                        INNER JOIN @Resources r ON ta.ResourceId = r.ResourceId
                        CROSS APPLY
                   (
                       SELECT MAX(ID) ID
                       FROM DemandItems di WITH(NOLOCK)
                       WHERE di.EntityId = ta.TaskAssignmentId
                   ) di
                        INNER JOIN DailyDistribution da WITH(NOLOCK) ON da.ID = di.ID
                   WHERE NOT EXISTS
                   (
                       SELECT TOP 1 1
                       FROM [~ResourceDemandItems] rdi WITH(NOLOCK)
                       WHERE rdi.UserAction <> ''
                             AND rdi.Item_Name_Id = ta.TaskAssignmentId
                   )
                         AND NOT EXISTS
                   (
                       SELECT TOP 1 1
                       FROM [~RSWDependencyAssignments] rda WITH(NOLOCK)
                       WHERE rda.Changed = 0x1
                             AND rda.AssignmentId = ta.TaskAssignmentId
                   );
            UPDATE @ProjectTeams
              SET 
                  DemandHours = (ptr.DemandHours - ISNULL(tt.PlannedHours,0))
            FROM @ProjectTeams ptr
                 CROSS APPLY
            (
                SELECT SUM(b.AssignmentHours) PlannedHours
                FROM @Balance b
                WHERE b.ProjectId = ptr.ProjectId
                      AND b.ResourceId = ptr.ResourceId
            ) tt
            WHERE ptr.PTCount = 1;
            INSERT INTO @NonWorkingDays
            (ResourceId, 
             NonWorkingDate
            )
                   SELECT rnw.ResourceId, 
                          rnw.NonWorkingDate
                   FROM ResourceNonWorkingDays rnw WITH(NOLOCK)
                        INNER JOIN @Resources rr ON rr.ResourceId = rnw.ResourceId
                                                    AND rnw.NonWorkingDate BETWEEN rr.StartDate AND rr.EndDate;
            UPDATE @ProjectTeams
              SET 
                  WorkingDays = tt.WorkingDays, 
                  LastDate = tt.LastDate
            FROM @ProjectTeams pt
                 CROSS APPLY
            (
                SELECT COUNT(wd.WorkingDate) WorkingDays, 
                       MAX(wd.WorkingDate) LastDate
                FROM WorkingDays wd WITH(NOLOCK)
                WHERE wd.WorkingDate BETWEEN pt.PlannedStart AND pt.PlannedFinish
                      AND NOT EXISTS
                (
                    SELECT TOP 1 1
                    FROM @NonWorkingDays rnwd
                    WHERE rnwd.ResourceId = pt.ResourceId
                          AND rnwd.NonWorkingDate = wd.WorkingDate
                )
            ) tt;
            UPDATE @ProjectTeams
              SET 
                  NonWorkingDays = DATEDIFF(dd, PlannedStart, PlannedFinish) + 1, 
                  LastDate = PlannedFinish
            WHERE WorkingDays = 0;
            IF EXISTS
            (
                SELECT TOP 1 1
                FROM @ProjectTeams
                WHERE PTCount = 2
            )  --  Multiple project teams begin

                BEGIN
                    UPDATE @ProjectTeams
                      SET 
                          RegularDateValue = FLOOR((EstimatedHours / WorkingDays) * @FloorConverter) / @FloorConverter, 
                          LastDateValue = EstimatedHours - ((FLOOR((EstimatedHours / WorkingDays) * @FloorConverter) / @FloorConverter) * WorkingDays)
                    WHERE EstimatedHours > 0
                          AND WorkingDays > 0
                          AND PTCount > 1;
                    UPDATE @ProjectTeams
                      SET 
                          RegularDateValue = FLOOR((EstimatedHours / NonWorkingDays) * @FloorConverter) / @FloorConverter, 
                          LastDateValue = EstimatedHours - ((FLOOR((EstimatedHours / NonWorkingDays) * @FloorConverter) / @FloorConverter) * NonWorkingDays)
                    WHERE EstimatedHours > 0
                          AND WorkingDays = 0
                          AND NonWorkingDays > 0
                          AND PTCount > 1;
                    INSERT INTO @Balance
                    (Type, 
                     ProjectId, 
                     ResourceId, 
                     SubItemId, 
                     ResDate, 
                     EstimatedHours
                    )
                           SELECT 'PRT', 
                                  pt.ProjectId, 
                                  pt.ResourceId, 
                                  pt.ProjectTeamId, 
                                  wd.WorkingDate,
                                  CASE
                                      WHEN wd.WorkingDate = pt.LastDate
                                      THEN(pt.RegularDateValue + pt.LastDateValue)
                                      ELSE pt.RegularDateValue
                                  END Effot
                           FROM @ProjectTeams pt
                                INNER JOIN WorkingDays wd WITH(NOLOCK) ON wd.WorkingDate BETWEEN pt.PlannedStart AND pt.PlannedFinish
                                                                          AND NOT EXISTS
                           (
                               SELECT TOP 1 1
                               FROM @NonWorkingDays nwd
                               WHERE nwd.ResourceId = pt.ResourceId
                                     AND nwd.NonWorkingDate = wd.WorkingDate
                           )
                           WHERE pt.EstimatedHours > 0
                                 AND pt.WorkingDays > 0
                                 AND pt.PTCount > 1
                           UNION ALL
                           SELECT 'PRT', 
                                  pt.ProjectId, 
                                  pt.ResourceId, 
                                  pt.ProjectTeamId, 
                                  wd.WorkingDate,
                                  CASE
                                      WHEN wd.WorkingDate = pt.LastDate
                                      THEN(pt.RegularDateValue + pt.LastDateValue)
                                      ELSE pt.RegularDateValue
                                  END Effot
                           FROM @ProjectTeams pt
                                INNER JOIN WorkingDays wd WITH(NOLOCK) ON wd.WorkingDate BETWEEN pt.PlannedStart AND pt.PlannedFinish
                           WHERE pt.EstimatedHours > 0
                                 AND pt.WorkingDays = 0
                                 AND NonWorkingDays > 0
                                 AND PTCount > 1;
                    UPDATE @Balance
                      SET 
                          AssignmentHours = ISNULL(FLOOR(((tta.TotalAssignmentHours * ptb.EstimatedHours) / ttp.TotEstimatedHours) * @FloorConverter) / @FloorConverter, 0)
                    FROM @Balance ptb
                         CROSS APPLY
                    (
                        SELECT SUM(ptb2.EstimatedHours) TotEstimatedHours
                        FROM @Balance ptb2
                        WHERE TYPE = 'PRT'
                              AND ptb.ProjectId = ptb2.ProjectId
                              AND ptb.ResourceId = ptb2.ResourceId
                              AND ptb.ResDate = ptb2.ResDate
                    ) ttp
                         CROSS APPLY
                    (
                        SELECT SUM(ptb2.AssignmentHours) TotalAssignmentHours
                        FROM @Balance ptb2
                        WHERE TYPE = 'PRJ'
                              AND ptb.ProjectId = ptb2.ProjectId
                              AND ptb.ResourceId = ptb2.ResourceId
                              AND ptb.ResDate = ptb2.ResDate
                    ) tta
                    WHERE ptb.Type = 'PRT'
                          AND ptb.EstimatedHours > 0
                          AND ttp.TotEstimatedHours > 0;
                    INSERT INTO @ProjectTeamDiff
                    (ProjectId, 
                     ResourceId, 
                     Diff
                    )
                           SELECT ptr.ProjectId, 
                                  ptr.ResourceId, 
                                  (ta.TotalAssignmentHours - tm.TotalDeductedHours)
                           FROM
                           (
                               SELECT DISTINCT 
                                      pt.ProjectId, 
                                      pt.ResourceId
                               FROM @ProjectTeams pt
                               WHERE pt.PTCount > 1
                           ) ptr
                           INNER JOIN
                           (
                               SELECT ptb.ProjectId, 
                                      ptb.ResourceId, 
                                      SUM(ptb.AssignmentHours) TotalAssignmentHours
                               FROM @Balance ptb
                               WHERE Type = 'PRJ'
                               GROUP BY ptb.ProjectId, 
                                        ptb.ResourceId
                           ) ta ON ptr.ProjectId = ta.ProjectId
                                   AND ptr.ResourceId = ta.ResourceId
                           INNER JOIN
                           (
                               SELECT ptb.ProjectId, 
                                      ptb.ResourceId, 
                                      SUM(ptb.AssignmentHours) TotalDeductedHours
                               FROM @Balance ptb
                               WHERE Type = 'PRT'
                               GROUP BY ptb.ProjectId, 
                                        ptb.ResourceId
                           ) tm ON ptr.ProjectId = tm.ProjectId
                                   AND ptr.ResourceId = tm.ResourceId;
                    IF EXISTS
                    (
                        SELECT TOP 1 1
                        FROM @ProjectTeamDiff
                    )
                        BEGIN
                            DECLARE @iTemp INT, @iMax INT, @Diff NUMERIC(12, 5), @TempDiff NUMERIC(12, 5), @PTID INT;
                            INSERT INTO @ProjectTeamBalance
                            (ProjectTeamId, 
                             ProjectId, 
                             ResourceId, 
                             EstimateHours, 
                             AssignmentHours
                            )
                                   SELECT ptb.SubItemId, 
                                          ptb.ProjectId, 
                                          ptb.ResourceId, 
                                          SUM(ptb.EstimatedHours), 
                                          SUM(ptb.AssignmentHours)
                                   FROM @ProjectTeamDiff ptd
                                        INNER JOIN @Balance ptb ON ptb.TYPE = 'PRT'
                                                                   AND ptb.ProjectId = ptd.ProjectId
                                                                   AND ptd.ResourceId = ptb.ResourceId
                                   GROUP BY ptb.SubItemId, 
                                            ptb.ProjectId, 
                                            ptb.ResourceId
                                   ORDER BY(10000 + CASE
                                                        WHEN SUM(ptb.AssignmentHours) = 0
                                                        THEN 0
                                                        ELSE SUM(ptb.EstimatedHours) - SUM(ptb.AssignmentHours)
                                                    END) DESC;
                            SELECT @iTemp = 1, 
                                   @iMax = MAX(PTBalanceId)
                            FROM @ProjectTeamBalance;
                            WHILE @iTemp <= @iMax
                                BEGIN
                                    SET @Diff = 0;
                                    SET @TempDiff = 0;
                                    SELECT @TempDiff = (ptb.EstimateHours - ptb.AssignmentHours), 
                                           @Diff = ptd.Diff
                                    FROM @ProjectTeamBalance ptb
                                         INNER JOIN @ProjectTeamDiff ptd ON ptb.PTBalanceId = @iTemp
                                                                            AND ptb.ProjectId = ptd.ProjectId
                                                                            AND ptb.ResourceId = ptd.ResourceId;
                                    IF @Diff <= 0
                                        GOTO NEXTTEAM;
                                    IF @TempDiff > @Diff
                                        SET @TempDiff = @Diff;
                                    UPDATE @ProjectTeamBalance
                                      SET 
                                          AssignmentHours = (AssignmentHours + @TempDiff)
                                    WHERE PTBalanceId = @iTemp;
                                    UPDATE @ProjectTeamDiff
                                      SET 
                                          Diff = (@Diff - @TempDiff)
                                    FROM @ProjectTeamBalance ptb
                                         INNER JOIN @ProjectTeamDiff ptd ON ptb.PTBalanceId = @iTemp
                                                                            AND ptb.ProjectId = ptd.ProjectId
                                                                            AND ptb.ResourceId = ptd.ResourceId;
                                    NEXTTEAM:
                                    SET @iTemp = @iTemp + 1;
                    END;
                    END;
                    IF EXISTS
                    (
                        SELECT TOP 1 1
                        FROM @ProjectTeamDiff
                        WHERE Diff > 0
                    )
                        BEGIN
                            UPDATE @ProjectTeamBalance
                              SET 
                                  AssignmentHours = ptb.AssignmentHours + ptd.Diff
                            FROM @ProjectTeamBalance ptb
                                 INNER JOIN @ProjectTeamDiff ptd ON ptb.ProjectId = ptd.ProjectId
                                                                    AND ptb.ResourceId = ptd.ResourceId
                                                                    AND ptd.Diff > 0
                                                                    AND NOT EXISTS
                            (
                                SELECT TOP 1 1
                                FROM @ProjectTeamBalance ptb1
                                WHERE ptb.ProjectId = ptb1.ProjectId
                                      AND ptb.ResourceId = ptb1.ResourceId
                                      AND ptb.PTBalanceId < ptb1.PTBalanceId
                            );
                    END;
                    IF EXISTS
                    (
                        SELECT TOP 1 1
                        FROM @ProjectTeamBalance
                        WHERE AssignmentHours > EstimateHours
                    )
                        BEGIN
                            INSERT INTO @RecalculateProjectTeam
                            (ProjectId, 
                             ResourceId, 
                             StartDate
                            )
                                   SELECT DISTINCT 
                                          ptr.ProjectId, 
                                          ptr.ResourceId, 
                                          ptr.PlannedStart
                                   FROM @ProjectTeams ptr
                                        INNER JOIN @ProjectTeamBalance ptb ON ptr.ProjectId = ptb.ProjectId
                                                                              AND ptr.ResourceId = ptb.ResourceId
                                                                              AND ptr.PTCount > 1
                                                                              AND NOT EXISTS
                                   (
                                       SELECT TOP 1 1
                                       FROM @ProjectTeams ptr2
                                       WHERE ptr.ProjectTeamId <> ptr2.ProjectTeamId
                                             AND ptr2.PTCount > 1
                                             AND ptr.ProjectId = ptr2.ProjectId
                                             AND ptr.ResourceId = ptr2.ResourceId
                                             AND ptr.PlannedStart BETWEEN DATEADD(dd, 1, ptr2.PlannedStart) AND DATEADD(dd, 1, ptr2.PlannedFinish)
                                   );
                            INSERT INTO @RecalculateProjectTeam
                            (ProjectId, 
                             ResourceId, 
                             FinishDate
                            )
                                   SELECT DISTINCT 
                                          ptr.ProjectId, 
                                          ptr.ResourceId, 
                                          ptr.PlannedFinish
                                   FROM @ProjectTeams ptr
                                        INNER JOIN @ProjectTeamBalance ptb ON ptr.ProjectId = ptb.ProjectId
                                                                              AND ptr.ResourceId = ptb.ResourceId
                                                                              AND ptr.PTCount > 1
                                                                              AND NOT EXISTS
                                   (
                                       SELECT TOP 1 1
                                       FROM @ProjectTeams ptr2
                                       WHERE ptr.ProjectTeamId <> ptr2.ProjectTeamId
                                             AND ptr2.PTCount > 1
                                             AND ptr.ProjectId = ptr2.ProjectId
                                             AND ptr.ResourceId = ptr2.ResourceId
                                             AND ptr.PlannedFinish BETWEEN DATEADD(dd, -1, ptr2.PlannedStart) AND DATEADD(dd, -1, ptr2.PlannedFinish)
                                   );
                            UPDATE @RecalculateProjectTeam
                              SET 
                                  FinishDate = tt.FinishDate
                            FROM @RecalculateProjectTeam pt
                                 INNER JOIN
                            (
                                SELECT ProjectId, 
                                       ResourceId, 
                                       FinishDate
                                FROM @RecalculateProjectTeam pt
                                WHERE pt.FinishDate IS NOT NULL
                            ) tt ON pt.StartDate IS NOT NULL
                                    AND pt.ProjectId = tt.ProjectId
                                    AND pt.ResourceId = tt.ResourceId
                                    AND tt.FinishDate >= pt.StartDate
                                    AND NOT EXISTS
                            (
                                SELECT TOP 1 1
                                FROM @RecalculateProjectTeam pt2
                                WHERE pt2.ProjectId = pt.ProjectId
                                      AND pt2.ResourceId = pt.ResourceId
                                      AND tt.FinishDate >= pt2.StartDate
                                      AND pt2.StartDate > pt.StartDate
                            );
                            DELETE @RecalculateProjectTeam
                            WHERE StartDate IS NULL;
                            UPDATE @ProjectTeamBalance
                              SET 
                                  PTID = ppt.PTID
                            FROM @ProjectTeamBalance ptb
                                 INNER JOIN @ProjectTeams ptr ON ptr.ProjectId = ptb.ProjectId
                                                                 AND ptr.ResourceId = ptb.ResourceId
                                                                 AND ptr.PTCount > 1
                                                                 AND ptr.ProjectTeamId = ptb.ProjectTeamId
                                 INNER JOIN @RecalculateProjectTeam ppt ON ptr.PlannedFinish >= ppt.StartDate
                                                                           AND ptr.PlannedStart <= ppt.FinishDate
                                                                           AND ppt.ProjectId = ptr.ProjectId
                                                                           AND ppt.ResourceId = ptr.ResourceId;
                            UPDATE @RecalculateProjectTeam
                              SET 
                                  Recalc = 1
                            FROM @RecalculateProjectTeam ppt
                            WHERE EXISTS
                            (
                                SELECT TOP 1 1
                                FROM @ProjectTeamBalance ptb
                                WHERE ptb.PTID = ppt.PTID
                                      AND ptb.EstimateHours < ptb.AssignmentHours
                            );
                            UPDATE @RecalculateProjectTeam
                              SET 
                                  Diff = (a.AssignmentHours - e.EstimateHours)
                            FROM @RecalculateProjectTeam ppt
                                 INNER JOIN
                            (
                                SELECT PTID, 
                                       SUM(CASE
                                               WHEN EstimateHours > AssignmentHours
                                               THEN AssignmentHours
                                               ELSE EstimateHours
                                           END) EstimateHours
                                FROM @ProjectTeamBalance
                                GROUP BY PTID
                            ) e ON ppt.PTID = e.PTID
                                 INNER JOIN
                            (
                                SELECT ppt.PTID, 
                                       SUM(ptb.AssignmentHours) AssignmentHours
                                FROM @Balance ptb
                                     INNER JOIN @RecalculateProjectTeam ppt ON ptb.TYPE = 'PRJ'
                                                                               AND ptb.ProjectId = ppt.ProjectId
                                                                               AND ptb.ResourceId = ppt.ResourceId
                                                                               AND ptb.ResDate BETWEEN ppt.StartDate AND ppt.FinishDate
                                GROUP BY ppt.PTID
                            ) a ON ppt.PTID = a.PTID;
                            UPDATE @ProjectTeamBalance
                              SET 
                                  AssignmentHours = EstimateHours
                            WHERE AssignmentHours > EstimateHours;
                            SELECT @iTemp = 1;
                            WHILE @iTemp <= @iMax
                                BEGIN
                                    SET @Diff = 0;
                                    SET @TempDiff = 0;
                                    SELECT @PTID = ppt.PTID, 
                                           @TempDiff = (ptb.EstimateHours - ptb.AssignmentHours), 
                                           @Diff = ppt.Diff
                                    FROM @ProjectTeamBalance ptb
                                         INNER JOIN @RecalculateProjectTeam ppt ON ptb.PTBalanceId = @iTemp
                                                                                   AND ptb.PTID = ppt.PTID
                                                                                   AND (ptb.EstimateHours - ptb.AssignmentHours) > 0
                                                                                   AND ppt.Diff > 0;
                                    IF ISNULL(@Diff, 0) <= 0
                                        GOTO NEXTTEAM1;
                                    IF @TempDiff > @Diff
                                        SET @TempDiff = @Diff;
                                    UPDATE @ProjectTeamBalance
                                      SET 
                                          AssignmentHours = (AssignmentHours + @TempDiff)
                                    WHERE PTBalanceId = @iTemp;
                                    UPDATE @RecalculateProjectTeam
                                      SET 
                                          Diff = (@Diff - @TempDiff)
                                    WHERE PTID = @PTID;
                                    NEXTTEAM1:
                                    SET @iTemp = @iTemp + 1;
                    END;
                            IF EXISTS
                            (
                                SELECT TOP 1 1
                                FROM @RecalculateProjectTeam
                                WHERE Diff > 0
                            )
                                BEGIN
                                    UPDATE @ProjectTeamBalance
                                      SET 
                                          AssignmentHours = ptb.AssignmentHours + ppt.Diff
                                    FROM @ProjectTeamBalance ptb
                                         INNER JOIN @RecalculateProjectTeam ppt ON ptb.PTID = ppt.PTID
                                                                                   AND ppt.Diff > 0
                                                                                   AND NOT EXISTS
                                    (
                                        SELECT TOP 1 1
                                        FROM @ProjectTeamBalance ptb1
                                        WHERE ptb.ProjectId = ptb1.ProjectId
                                              AND ptb.ResourceId = ptb1.ResourceId
                                              AND ptb.PTBalanceId < ptb1.PTBalanceId
                                    );
                            END;
                    END;
            END;   -- Multiple project teams end 

            UPDATE @ProjectTeams
              SET 
                  DemandHours = (ptr.EstimatedHours - ISNULL(ptb.AssignmentHours, 0))
            FROM @ProjectTeams ptr
                 INNER JOIN @ProjectTeamBalance ptb ON ptb.ProjectTeamId = ptr.ProjectTeamId
                                                       AND ptr.PTCount > 1;
            UPDATE @ProjectTeams
              SET 
                  Redistribute = 0x1
            FROM @ProjectTeams pt
                 INNER JOIN [~ResourceDemandItems] rdi WITH(NOLOCK) ON rdi.Item_Name_Id = pt.ProjectTeamId
                                                                       AND rdi.Item_PlannedHours <> pt.DemandHours;        
			UPDATE @ProjectTeams
                SET 
                    Redistribute = 0x1
            FROM @ProjectTeams pt
                 INNER JOIN ProjectTeam p WITH(NOLOCK) ON pt.Visible = 0x0
                                              AND p.ProjectTeamId = pt.ProjectTeamId
                                              AND CASE
                                                      WHEN @PNDUnit = 'H'
                                                      THEN p.DemandHours
                                                      ELSE p.DemandDays
                                                  END <> pt.DemandHours;
            UPDATE [~ResourceDemandItems]
              SET 
                  SystemAction =  CASE WHEN rdi.UserAction = @NoChange THEN 'U' ELSE rdi.UserAction END, 
                  Item_PlannedHours = pt.DemandHours
            FROM [~ResourceDemandItems] rdi WITH(NOLOCK)
                 INNER JOIN @ProjectTeams pt ON rdi.Item_Name_Id = pt.ProjectTeamId
                                                AND pt.Redistribute = 0x1;
            IF EXISTS
            (
                SELECT TOP 1 1
                FROM @ProjectTeams
                WHERE Redistribute = 0x1
            )
                BEGIN
                    INSERT INTO [~RSWDependencyProjectTeams]
                    (ProjectTeamId, 
                     ProjectId, 
                     ResourceId, 
                     StartDate, 
                     FinishDate, 
                     EstimatedHours, 
                     DemandHours, 
                     Changed
                    )
                           SELECT pt.ProjectTeamId, 
                                  pt.ProjectId, 
                                  pt.ResourceId, 
                                  pt.PlannedStart, 
                                  pt.PlannedFInish, 
                                  pt.EstimatedHours, 
                                  pt.DemandHours, 
                                  0x1
                           FROM @ProjectTeams pt
                           WHERE pt.Redistribute = 0x1
                                 AND pt.Visible = 0x0;

                    -- Calculate demand hours  and last day demand hours for each service 
                    UPDATE @ProjectTeams
                      SET 
                          RegularDateValue = FLOOR((DemandHours / WorkingDays) * @FloorConverter) / @FloorConverter, 
                          LastDateValue = DemandHours - ((FLOOR((DemandHours / WorkingDays) * @FloorConverter) / @FloorConverter) * WorkingDays)
                    WHERE WorkingDays > 0
                          AND DemandHours > 0
                          AND Redistribute = 0x1;

                    --- non working days 
                    UPDATE @ProjectTeams
                    SET
                        RegularDateValue = FLOOR((DemandHours / NonWorkingDays) * @FloorConverter) / @FloorConverter,
                        LastDateValue = DemandHours - ((FLOOR((DemandHours / NonWorkingDays) * @FloorConverter) / @FloorConverter) * NonWorkingDays)
                    WHERE WorkingDays = 0
                        AND DemandHours > 0
						AND NonWorkingDays > 0
                        AND Redistribute = 0x1;

                    DELETE [~ResourceDemandDailyDistribution]
                    FROM [~ResourceDemandDailyDistribution] da WITH(NOLOCK)
                         INNER JOIN @ProjectTeams pt ON pt.ProjectTeamId = da.EntityId
                                                        AND pt.Redistribute = 0x1;
                    
                    --- even distibution from  project teams 
                    INSERT INTO [~ResourceDemandDailyDistribution]
                    (EntityId, 
                     Effort, 
                     DemandDate
                    )
                           SELECT pt.ProjectTeamId,
                                  CASE
                                      WHEN wd.WorkingDate = pt.LastDate
                                      THEN(pt.RegularDateValue + pt.LastDateValue)
                                      ELSE pt.RegularDateValue
                                  END DemandHours, 
                                  wd.WorkingDate
                           FROM @ProjectTeams pt
                                INNER JOIN WorkingDays wd WITH(NOLOCK) ON wd.WorkingDate BETWEEN pt.PlannedStart AND pt.PlannedFinish
                                                                          AND NOT EXISTS
                           (
                               SELECT TOP 1 1
                               FROM @NonWorkingDays nwd
                               WHERE nwd.ResourceId = pt.ResourceId
                                     AND nwd.NonWorkingDate = wd.WorkingDate
                           )
                           WHERE pt.DemandHours > 0
                                 AND pt.WorkingDays > 0
                                 AND pt.Redistribute = 0x1
                           UNION ALL
                           SELECT pt.ProjectTeamId,
                                  CASE
                                      WHEN wd.WorkingDate = pt.LastDate
                                      THEN(pt.RegularDateValue + pt.LastDateValue)
                                      ELSE pt.RegularDateValue
                                  END DemandHours, 
                                  wd.WorkingDate
                           FROM @ProjectTeams pt
                                INNER JOIN WorkingDays wd WITH(NOLOCK) ON wd.WorkingDate BETWEEN pt.PlannedStart AND pt.PlannedFinish
                           WHERE pt.DemandHours > 0
                                 AND pt.WorkingDays = 0
                                 AND pt.NonWorkingDays > 0
                                 AND pt.Redistribute = 0x1;
            END;
            INSERT INTO @Failures
            (FailureType, 
             ErrorCode, 
             ResourceId, 
             EntityId, 
             ParentEntityId, 
             EntityType
            )
                   SELECT @Failure, 
                          @ProjTeamDemandHours, 
                          ta.ResourceId, 
                          ta.TaskAssignmentId, 
                          ta.ProjectId, 
                          @Assignment
                   FROM @TaskAssignment ta
                        INNER JOIN Resources r WITH(NOLOCK) ON r.ResourceId = ta.ResourceId
                                                               AND r.ExemptFromResRequest = 0x0
                        INNER JOIN @ProjectTeamBalance ptb ON ptb.ProjectId = ta.ProjectId
                                                              AND ptb.ResourceId = ta.ResourceId
                                                              AND ptb.EstimateHours - ptb.AssignmentHours < 0
                        INNER JOIN ErrorCodes er WITH(NOLOCK) ON ErrorCode = @ProjTeamDemandHours
                   UNION 
                   SELECT @Failure, 
                          @ProjTeamDemandHours, 
                          ta.ResourceId, 
                          ta.TaskAssignmentId, 
                          ta.ProjectId, 
                          @Assignment
                   FROM @TaskAssignment ta
                        INNER JOIN Resources r WITH(NOLOCK) ON r.ResourceId = ta.ResourceId
                                                               AND r.ExemptFromResRequest = 0x0
                        INNER JOIN @ProjectTeams ptb ON ptb.ProjectId = ta.ProjectId
                                                        AND ptb.ResourceId = ta.ResourceId
                                                        AND ptb.DemandHours < 0
                                                        AND ptb.PTCount = 1
                        INNER JOIN ErrorCodes er WITH(NOLOCK) ON ErrorCode = @ProjTeamDemandHours;
            UPDATE @Failures
              SET 
                  RSWID = tt.ID, 
                  RSWEntityId = tt.Item_Name_Id
            FROM @Failures f
                 CROSS APPLY
            (
                SELECT TOP 1 rdi.ID, 
                             rdi.Item_Name_Id
                FROM [~ResourceDemandItems] rdi WITH(NOLOCK)
                WHERE rdi.Resource_Name_Id = f.ResourceId
                      AND rdi.Entity_Name_Id = f.ParentEntityId
                ORDER BY UserAction DESC
            ) tt;
            IF EXISTS
            (
                SELECT TOP 1 1
                FROM @Failures
                WHERE RSWID = 0
            )
                BEGIN
                    SELECT @TempCount = MIN(ID), 
                           @Max = MAX(ID)
                    FROM @Failures
                    WHERE RSWID = 0;
                    WHILE @TempCount <= @Max
                        BEGIN
                            SET @TaskIdentity = NULL;
                            SELECT @TaskIdentity = t.TaskIdentity
                            FROM [~RSWDependencyAssignments] dpa WITH(NOLOCK)
                                 INNER JOIN Tasks t WITH(NOLOCK) ON dpa.TaskId = t.Taskid
                                 INNER JOIN @Failures f ON f.EntityId = dpa.AssignmentId
                                                           AND f.ID = @TempCount;
                            IF(@TaskIdentity IS NOT NULL)
                                BEGIN
                                    UPDATE @Failures
                                      SET 
                                          RSWID = tt3.ID, 
                                          RSWEntityId = tt3.Item_Name_Id
                                    FROM @Failures f
                                         CROSS APPLY
                                    (
                                        SELECT tt2.ID, 
                                               tt2.Item_Name_Id
                                        FROM
                                        (
                                            SELECT DISTINCT 
                                                   Taskid
                                            FROM [~ResourceDemandItems]
                                            WHERE TaskId IS NOT NULL
                                        ) tt
                                        INNER JOIN Tasks t WITH(NOLOCK) ON t.TaskId = tt.TaskId
                                        INNER JOIN TaskRelation tr WITH(NOLOCK) ON tr.TaskIdentity = @TaskIdentity
                                                                                   AND CHARINDEX('.' + CAST(t.TaskIdentity AS VARCHAR(100)) + '.', '.' + tr.TaskStructure + '.') > 0
                                        CROSS APPLY
                                        (
                                            SELECT TOP 1 rdi.ID, 
                                                         rdi.Item_Name_Id
                                            FROM [~ResourceDemandItems] rdi WITH(NOLOCK)
                                            WHERE rdi.TasKid = t.TaskId
                                            ORDER BY UserAction DESC
                                        ) tt2
                                    ) tt3
                                    WHERE f.ID = @TempCount;
                            END;
                            SET @TempCount = @TempCount + 1;
            END;
            END;
    END;   -- rebalance project teams
    SELECT DISTINCT 
           RSWID Id, 
           RSWEntityId EntityId, 
           FailureType, 
           ErrorCode, 
           Name
    FROM @Failures;
    SET NOCOUNT OFF;
END;
";

		/// <summary>
		/// Supplies both the connection and the transaction scope that Get uses. It is set once in
		/// the constructor and never reassigned.
		/// </summary>
		private readonly IConnectionProvider _connectionProvider;

		/// <summary>
		/// Takes its only dependency by injection. Nothing is opened or queried here, so building
		/// an instance does no database work.
		/// </summary>
		public ProjectTeamValidatorRepository(IConnectionProvider connectionProvider)
		{
			// Passes the provider to the ArgumentIsNotNull guard before storing it, so the check
			// runs ahead of any use in Get.
			connectionProvider.ArgumentIsNotNull(nameof(connectionProvider));
			// This reference is the only state the instance keeps; every call to Get draws its
			// scope and connection from it.
			_connectionProvider = connectionProvider;
		}

		/// <summary>
		/// Returns one model per distinct failure row, and an empty list when no project qualifies
		/// or nothing fails. Id is the matched demand item's ID and EntityId is that item's
		/// Item_Name_Id; when no item matched, both keep the column defaults. Failures are first
		/// matched to the top demand item for the same resource and project, ordered by UserAction
		/// descending. Assignment failures that remain unmatched fall back to an item whose task
		/// identity appears as a whole segment in the TaskStructure of the assignment's own task.
		/// Wrapping both strings in dots keeps identity 12 from matching segment 112.
		/// </summary>
		public IEnumerable<ResourceDemandModel> Get(IExecutionContext executionContext)
		{
			// Guards the context before ResourceId is read from it.
			executionContext.ArgumentIsNotNull(nameof(executionContext));

			// The resource id reaches the SQL only through ParseQueryForTempDb, because the query
			// is sent with no parameters. An empty GUID is therefore rejected here, before any
			// connection is opened.
			if (executionContext.ResourceId == default(Guid))
			{
				// Reports the offending member by name, so the caller can tell which value was out
				// of range.
				throw new ArgumentOutOfRangeException(nameof(executionContext.ResourceId));
			}

			// Suppressing the scope takes the batch out of any ambient transaction. Its deletes
			// and writes to [~RSWDependencyProjectTeams], [~ResourceDemandItems] and
			// [~ResourceDemandDailyDistribution] therefore commit on their own and are not rolled
			// back with the caller's transaction. The async-flow option is suppressed too, so the
			// scope does not flow across awaits.
			using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress,
				TransactionScopeAsyncFlowOption.Suppress))
			using (var conn = _connectionProvider.GetConnection())
			{
				// Executing the batch also rewrites demand. For a single team, demand is the
				// estimate minus assignment effort: 40 − 30 gives 10, and a negative result raises
				// the demand-hours failure. Redistributed demand is spread evenly over the team's
				// working days and floored to five decimals: 10 hours over 3 days gives 3.33333 a
				// day and 3.33334 on the last day. The int casts turn the TINYINT FailureType,
				// which is 0 on every row, and the INT ErrorCode into plain ints. ToList completes
				// the projection before the connection and scope are disposed.
				return conn.Query(
						ValidateProjectTeams.ParseQueryForTempDb(executionContext.ResourceId, AlbezoEntity.ResourceDemand, true))
					.Select(x => new ResourceDemandModel
					{
						Id = x.Id,
						EntityId = x.EntityId,
						Attributes =
						{
							{ "ErrorCode", (int)x.ErrorCode },
							{ "FailureType", (int)x.FailureType }
						}
					})
					.ToList();
			}
		}
	}
}
