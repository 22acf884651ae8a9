/*
 * Saves a batch of staged resource-demand changes for task assignments by appending many T-SQL
 * segments to one list, running them as a single batch on one connection, and reporting which
 * assignments changed. Save checks the execution context, clears the shared statement list and
 * calls SaveTaskAssignment, which appends the segments in a fixed order. The first segment
 * declares the variables and table variables, such as @MergeAssignment and @NewAssignment, that
 * later segments read, so the order matters. The batch reads staged rows from
 * [~ResourceDemandItems], [~ResourceDemandDailyDistribution] and the dependency tables. It then
 * updates, merges, clones and soft-deletes TaskAssignment rows, writes daily-distribution
 * snapshots and rolls the results up to Tasks. Its two result sets give clone source/target pairs,
 * which go to the configurable fields repository, and the modified assignment ids, which are
 * returned as DemandChange values.
 */
using Albezo.BusinessServices.Publishers;
using Albezo.BusinessServices.Repositories.ConfigurableFields;
using Albezo.BusinessServices.ResourceScheduling;
using Albezo.CommonServices;
using Albezo.CommonServices.Enumerations;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Dapper;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandUpdater
{
    /// <summary>
    /// Task Assignment updater
    /// </summary>
    public class TaskAssignmentUpdater : IDemandUpdater
    {
        #region SQL segments

        /// <summary>
        /// Query contains changes of complete
        /// </summary>
        private const string CompletedChangedQuery = @"
DECLARE @AssignmentCompletedChanged TABLE
(ProjectId    UNIQUEIDENTIFIER,
 TaskId       UNIQUEIDENTIFIER,
 ResourceId   UNIQUEIDENTIFIER,
 AssignmentId UNIQUEIDENTIFIER,
 TaskStatus   VARCHAR(3),
 WBS          VARCHAR(510)
);
DECLARE @TaskCompletedChanged TABLE
(ProjectId        UNIQUEIDENTIFIER,
 TaskId           UNIQUEIDENTIFIER,
 Completed        BIT,
 WBS              VARCHAR(510),
 AllowToCompleted BIT DEFAULT 0x0
);
INSERT INTO @AssignmentCompletedChanged
(ProjectId,
 TaskId,
 ResourceId,
 AssignmentId,
 TaskStatus,
 WBS
)
       SELECT rc.Entity_Name_Id,
              rc.TaskId,
              rc.Resource_Name_Id,
              rc.Item_Name_Id,
              CASE
                  WHEN rc.Item_Completed = 0x1
                  THEN 'C'
                  ELSE ''
              END,
              t.WBS
       FROM [~ResourceDemandItems] rc WITH (NOLOCK)
            INNER JOIN TaskAssignment ta WITH (NOLOCK) ON rc.Item_Name_Id = ta.TaskAssignmentId
                                                          AND ((ISNULL(ta.TaskStatus, '') <> 'C'
                                                                AND rc.Item_Completed = 0x1)
                                                               OR (ISNULL(ta.TaskStatus, '') = 'C'
                                                                   AND rc.Item_Completed = 0x0))
            INNER JOIN Tasks t WITH (NOLOCK) ON rc.TaskId = t.TaskId
       WHERE rc.UserAction = @UserActionUpdate
             AND rc.EntityType = @AssignmentType;
INSERT INTO @AssignmentCompletedChanged
(ProjectId,
 TaskId,
 ResourceId,
 AssignmentId,
 TaskStatus,
 WBS
)
       SELECT rc.Entity_Name_Id,
              rc.TaskId,
              rc.Resource_Name_Id,
              rc.Item_Name_Id,
              CASE
                  WHEN rc.Item_Completed = 0x1
                  THEN 'C'
                  ELSE ''
              END,
              t.WBS
       FROM [~ResourceDemandItems] rc WITH (NOLOCK)
            INNER JOIN Tasks t WITH (NOLOCK) ON rc.TaskId = t.TaskId
       WHERE rc.UserAction = @UserActionInsert
             AND rc.SystemAction <> @SystemActionDelete
             AND rc.EntityType = @AssignmentType;


-- uncomplete tasks
INSERT INTO @TaskCompletedChanged
(ProjectId,
 TaskId,
 Completed,
 WBS
)
       SELECT DISTINCT
              t.ProjectId,
              t.TaskId,
              0x0,
              t.WBS
       FROM Tasks t WITH (NOLOCK)
            INNER JOIN @AssignmentCompletedChanged c ON c.ProjectId = t.ProjectId
                                                        AND c.TaskStatus = ''
                                                        AND (c.TaskId = t.TaskId
                                                             OR c.WBS LIKE t.WBS+'.%')
       WHERE t.Draft = t.Deleted
             AND t.Completed = 0x1;


 
-- complete tasks
IF EXISTS
(
    SELECT TOP 1 1
    FROM @AssignmentCompletedChanged
    WHERE TaskStatus = 'C'
)
    BEGIN
        INSERT INTO @TaskCompletedChanged
        (ProjectId,
         TaskId,
         Completed,
         WBS,
         AllowToCompleted
        )
               SELECT DISTINCT
                      t.ProjectId,
                      t.TaskId,
                      t.Completed,
                      t.WBS,
                      0x1
               FROM Tasks t WITH (NOLOCK)
                    INNER JOIN @AssignmentCompletedChanged c ON c.ProjectId = t.ProjectId
                                                                AND c.TaskStatus = 'C'
                                                                AND (c.TaskId = t.TaskId
                                                                     OR c.WBS LIKE t.WBS+'.%')
               WHERE t.Draft = t.Deleted
                     AND t.Completed = 0x0
                     AND NOT EXISTS
               (
                   SELECT TOP 1 1
                   FROM @TaskCompletedChanged tc
                   WHERE tc.TaskId = t.Taskid
               );
        UPDATE @TaskCompletedChanged
          SET
              AllowToCompleted = 0x0
        FROM @TaskCompletedChanged tc
        WHERE AllowToCompleted = 0x1
              AND EXISTS
        (
            SELECT TOP 1 1
            FROM @AssignmentCompletedChanged ac
            WHERE TaskStatus = ''
                  AND ac.TasKId = tc.TasKId
        );
        UPDATE @TaskCompletedChanged
          SET
              AllowToCompleted = 0x0
        FROM @TaskCompletedChanged tc
        WHERE AllowToCompleted = 0x1
              AND EXISTS
        (
            SELECT TOP 1 1
            FROM TaskAssignment ta WITH (NOLOCK)
                 INNER JOIN Tasks t WITH (NOLOCK) ON t.TaskId = ta.TaskId
            WHERE ta.TasKId = tc.TasKId
                  AND ta.Deleted = t.Draft
                  AND ISNULL(ta.TaskStatus, '') <> 'C'
                  AND NOT EXISTS
            (
                SELECT TOP 1 1
                FROM @AssignmentCompletedChanged ac
                WHERE ta.TaskId = ac.TaskId
                      AND ta.ResourceId = ac.ResourceId
            )
                  AND NOT EXISTS
            (
                SELECT TOP 1 1
                FROM [~ResourceDemandItems] rc WITH (NOLOCK)
                WHERE ta.TaskAssignmentId = rc.Item_Name_Id
                      AND rc.SystemAction = @SystemActionDelete
                      AND rc.EntityType = @AssignmentType
            )
        );
        UPDATE @TaskCompletedChanged
          SET
              AllowToCompleted = 0x0
        FROM @TaskCompletedChanged tc
        WHERE AllowToCompleted = 0x1
              AND EXISTS
        (
            SELECT TOP 1 1
            FROM SubProject s WITH (NOLOCK)
                 INNER JOIN Project p WITH (NOLOCK) ON p.ProjectId = s.SubProjectId
                                                       AND p.Deleted = 0x0
                                                       AND ISNULL(p.ProjectStatus, 'A') <> 'C'
            WHERE tc.TaskId = s.TaskId
        );
        UPDATE @TaskCompletedChanged
          SET
              Completed = 0x1
        FROM @TaskCompletedChanged tc
        WHERE tc.Completed = 0x0
              AND tc.AllowToCompleted = 0x1
              AND NOT EXISTS
        (
            SELECT TOP 1 1
            FROM @TaskCompletedChanged tc2
            WHERE tc.ProjectId = tc2.ProjectId
                  AND tc2.WBS LIKE tc.WBS+'.%'
                  AND tc2.AllowToCompleted = 0x0
        );
    END;
UPDATE Tasks
  SET
      Completed = 0x1,
      UpdatedOn = @Now,
      UpdatedBy = @ResourceId
FROM Tasks t WITH (NOLOCK)
     INNER JOIN @TaskCompletedChanged tc ON t.TaskId = tc.TaskId
                                            AND t.Completed = 0x0
                                            AND tc.Completed = 0x1
                                            AND tc.AllowToCompleted = 0x1;
UPDATE Tasks
  SET
      Completed = 0x0,
      UpdatedOn = @Now,
      UpdatedBy = @ResourceId
FROM Tasks t WITH (NOLOCK)
     INNER JOIN @TaskCompletedChanged tc ON t.TaskId = tc.TaskId
                                            AND t.Completed = 0x1
                                            AND tc.Completed = 0x0;
";

        /// <summary>
        /// Query saves standard logic
        /// </summary>
        private const string GeneralSavingQuery = @"
DECLARE
@PNDUnit                CHAR(1) = 'H',
@PNDUnitDays            CHAR(1) = 'D',
@AssignmentType         VARCHAR(3) = 'PRJ',
@UserActionInsert       VARCHAR(1) = 'I',
@UserActionUpdate       VARCHAR(1) = 'U',
@SystemActionDelete     VARCHAR(1) = 'D',
@Now                    DATETIME = GETDATE(),
@NowDate				DATE  = GETDATE(),
@NullId                 UNIQUEIDENTIFIER = '00000000-0000-0000-0000-000000000000',
@LockAssignment         BIT = 0x00,
@ZeroOut                CHAR(20) = '{0}',
@SourcereAssignDeleteOption CHAR(20),
@TimeEntryRestrictionsEnabled BIT = 0x0, 
@MaxId BIGINT;

DECLARE @MergeAssignment TABLE
(
    TaskId              UNIQUEIDENTIFIER,
    ResourceId          UNIQUEIDENTIFIER,
    TaskAssignmentId    UNIQUEIDENTIFIER,
    AssignmentId        UNIQUEIDENTIFIER,
    TaskAssignmentCompleted BIT
);
DECLARE @NewAssignment TABLE
(
    TaskId              UNIQUEIDENTIFIER,
    ResourceId          UNIQUEIDENTIFIER,
    AssignmentId        UNIQUEIDENTIFIER,
    SourceAssignmentId  UNIQUEIDENTIFIER
);
DECLARE @Assignment TABLE
(
    AssignmentId        UNIQUEIDENTIFIER
);
DECLARE @NoPlannedChangeAssignment TABLE
(
    ProjectId           UNIQUEIDENTIFIER,
    TaskId              UNIQUEIDENTIFIER,
    ResourceId          UNIQUEIDENTIFIER,
    TaskAssignmentId    UNIQUEIDENTIFIER
);

SELECT
    @PNDUnit = PNDUnit
    FROM [~RSWSettings] WITH (NOLOCK);
SELECT 
    @TimeEntryRestrictionsEnabled = TimeEntryRestrictionsEnabled 
    FROM ServerSettings WITH (NOLOCK);


WITH CTE(Cookie) AS (
    SELECT CAST(XMLStr AS XML)
    FROM Cookies WITH (NOLOCK)
    WHERE ObjId = 'ResourceSchedulingWorksheetSettings'
	   AND Rid = @ResourceId
)
SELECT @SourcereAssignDeleteOption = c.Cookie.value('(/root/@sourcereassignoption)[1]', 'VARCHAR(20)')
FROM CTE c;
SET @SourcereAssignDeleteOption = ISNULL(@SourcereAssignDeleteOption, @ZeroOut);
IF @SourcereAssignDeleteOption <> @ZeroOut
BEGIN
    SET @LockAssignment = 0x01;
END;


INSERT INTO @MergeAssignment
(
    TaskId,
    ResourceId,
    TaskAssignmentId,
    AssignmentId,
    TaskAssignmentCompleted
)
SELECT
    ta.TaskId,
    ta.ResourceId,
    ta.TaskAssignmentId,
    i.Item_Name_Id,
    CASE 
	    WHEN ISNULL(ta.TaskStatus, '') = 'C'
	    THEN 0x01
	    ELSE 0x00
    END
    FROM [~ResourceDemandItems] i WITH (NOLOCK)
    INNER JOIN TaskAssignment ta WITH (NOLOCK)
        ON ta.TaskId = i.TaskId
        AND ta.ResourceId = i.Resource_Name_Id
        AND ta.Deleted = 0x0
    WHERE
        i.EntityType = @AssignmentType
        AND i.UserAction = @UserActionInsert
        AND i.OriginalItem_Name_Id IS NOT NULL;

INSERT INTO @NewAssignment
(
    TaskId,
    ResourceId,
    AssignmentId,
    SourceAssignmentId
)
SELECT
    i.TaskId,
    i.Resource_Name_Id,
    i.Item_Name_Id,
    i.OriginalItem_Name_Id
    FROM [~ResourceDemandItems] i WITH (NOLOCK)
    INNER JOIN TaskAssignment ta WITH (NOLOCK)
        ON ta.TaskAssignmentId = i.OriginalItem_Name_Id
        AND ta.Deleted = 0x0
    WHERE
        i.EntityType = @AssignmentType
        AND i.UserAction = @UserActionInsert
        AND i.OriginalItem_Name_Id IS NOT NULL
        AND NOT EXISTS(
            SELECT
                TOP 1 1
                FROM @MergeAssignment ma
                WHERE
                    i.Item_Name_Id = ma.AssignmentId);
";

        /// <summary>
        /// Query calculates dependency changed assignment before save those assignments
        /// </summary>
        private const string CalculateBeforeSaveQuery = @"
DECLARE @MergeDistribution TABLE (
    AssignmentId    UNIQUEIDENTIFIER,
    DemandDate      DATE,
    DemandEffort    NUMERIC(12,5));

WITH CTE_DependencyChangedUpdate (TaskAssignmentId, AssignmentId) AS (
    SELECT i.TaskAssignmentId, 
           i.AssignmentId
    FROM @MergeAssignment i 
    INNER JOIN [~RSWDependencyAssignments] da WITH (NOLOCK) 
	    ON i.TaskAssignmentId = da.AssignmentId 
            AND da.Changed = 0x01
    WHERE EXISTS(SELECT TOP 1 1 FROM [~ResourceDemandDailyDistribution] sdd WITH (NOLOCK) 
	   WHERE i.TaskAssignmentId = sdd.EntityId)
)
UPDATE tdd
    SET Effort = tdd.Effort + hdd.Effort
FROM CTE_DependencyChangedUpdate c 
INNER JOIN [~ResourceDemandDailyDistribution] tdd WITH (NOLOCK) 
	   ON c.AssignmentId = tdd.EntityId 
INNER JOIN [~ResourceDemandDailyDistribution] hdd WITH (NOLOCK) 
	   ON c.TaskAssignmentId = hdd.EntityId 
            AND hdd.DemandDate = tdd.DemandDate;

WITH CTE_DependencyChangedInsert (TaskAssignmentId, AssignmentId) AS (
    SELECT i.TaskAssignmentId, 
           i.AssignmentId
    FROM @MergeAssignment i 
    INNER JOIN [~RSWDependencyAssignments] da WITH (NOLOCK) 
	    ON i.TaskAssignmentId = da.AssignmentId 
            AND da.Changed = 0x01
    WHERE EXISTS(SELECT TOP 1 1 FROM [~ResourceDemandDailyDistribution] sdd WITH (NOLOCK) 
	   WHERE i.TaskAssignmentId = sdd.EntityId)
)
INSERT INTO [~ResourceDemandDailyDistribution]
SELECT c.AssignmentId, hdd.DemandDate, hdd.Effort
FROM CTE_DependencyChangedInsert c 
INNER JOIN [~ResourceDemandDailyDistribution] hdd WITH (NOLOCK) 
	   ON c.TaskAssignmentId = hdd.EntityId
WHERE NOT EXISTS(SELECT TOP 1 1
		    FROM [~ResourceDemandDailyDistribution] tdd WITH (NOLOCK) 
		    WHERE c.AssignmentId = tdd.EntityId 
                AND hdd.DemandDate = tdd.DemandDate);

WITH CTE_MergeDistribution (AssignmentId, TaskAssignmentId, ConversionToDay) AS (
    SELECT i.AssignmentId, i.TaskAssignmentId, d.ConversionToDay
    FROM @MergeAssignment i 
    INNER JOIN [~ResourceDemandItems] d WITH (NOLOCK) 
        ON i.TaskId = d.TaskId AND i.ResourceId = d.Resource_Name_Id 
    WHERE NOT EXISTS(SELECT TOP 1 1 FROM [~RSWDependencyAssignments] da WITH (NOLOCK) 
			    WHERE i.TaskId = da.TaskId 
                    AND i.ResourceId = da.ResourceId 
                    AND da.Changed = 0x01)
)
INSERT INTO @MergeDistribution
SELECT  md.AssignmentId, 
        dd.DemandDate, 
        CASE WHEN @PNDUnit = @PNDUnitDays
	         THEN dd.DemandHours/md.ConversionToDay
	         ELSE dd.DemandHours
        END
FROM CTE_MergeDistribution md
CROSS APPLY (SELECT MAX(ID) AS MaxId
             FROM DemandItems di WITH (NOLOCK)
             WHERE di.EntityId = md.TaskAssignmentId
		  ) tt
INNER JOIN DailyDistribution dd WITH (NOLOCK) 
        ON tt.MaxId = dd.ID;

UPDATE [~ResourceDemandDailyDistribution]
    SET Effort = dd.Effort + m.DemandEffort
FROM [~ResourceDemandDailyDistribution] dd WITH (NOLOCK)
INNER JOIN @MergeDistribution m 
        ON dd.EntityId = m.AssignmentId 
            AND dd.DemandDate = m.DemandDate;

INSERT INTO [~ResourceDemandDailyDistribution]
SELECT m.AssignmentId, m.DemandDate, m.DemandEffort
FROM @MergeDistribution m
WHERE NOT EXISTS(SELECT TOP 1 1 FROM [~ResourceDemandDailyDistribution] dd WITH (NOLOCK) 
                WHERE dd.EntityId = m.AssignmentId 
                    AND dd.DemandDate = m.DemandDate);

INSERT INTO @Assignment (AssignmentId)
SELECT DISTINCT AssignmentId
FROM @MergeAssignment;

UPDATE  [~ResourceDemandItems]
    SET Item_PlannedStart = 
	   CASE 
		  WHEN Item_PlannedStart > MinDate 
		  THEN MinDate ELSE Item_PlannedStart 
	   END,
	   Item_PlannedFinish = 
	   CASE 
		  WHEN Item_PlannedFinish > MaxDate 
		  THEN Item_PlannedFinish ELSE MaxDate
	    END,
	   Item_PlannedHours = t.Effort
FROM [~ResourceDemandItems] d WITH (NOLOCK)
INNER JOIN (SELECT a.AssignmentId, 
			 MIN(dd.DemandDate) MinDate,  
			 MAX(dd.DemandDate) MaxDate, 
			 SUM(dd.Effort) Effort
		  FROM @Assignment a
		  INNER JOIN [~ResourceDemandDailyDistribution] dd WITH (NOLOCK)
				ON a.AssignmentId = dd.EntityId
		  GROUP BY a.AssignmentId
		  ) t ON d.Item_Name_Id = t.AssignmentId;

UPDATE [~ResourceDemandItems] 
       SET Duration = tt.Duration
FROM [~ResourceDemandItems] di WITH (NOLOCK)
INNER JOIN @Assignment a ON a.AssignmentId = di.Item_Name_Id
CROSS APPLY
	 (
	   SELECT COUNT(1) AS Duration
	   FROM
	   (
             SELECT WorkingDate
             FROM WorkingDays WITH (NOLOCK)
             WHERE WorkingDate BETWEEN di.Item_PlannedStart AND di.Item_PlannedFinish
             EXCEPT
             SELECT NonWorkingDate
             FROM ResourceNonWorkingDays WITH (NOLOCK)
             WHERE NonWorkingDate BETWEEN di.Item_PlannedStart AND di.Item_PlannedFinish
                   AND ResourceId = di.Resource_Name_Id
	   ) t
	 ) tt 
WHERE di.UserAction IN (@UserActionUpdate, @UserActionInsert)
    AND di.SystemAction <> @SystemActionDelete
    AND di.EntityType = @AssignmentType;
";

        /// <summary>
        /// Query collects assignments that have no chagning during dependency calculation
        /// </summary>
        private const string NoPlannedChangeAssignmentQuery = @"
INSERT INTO @NoPlannedChangeAssignment
(
    ProjectId,
    TaskId,
    ResourceId,
    TaskAssignmentId
)
SELECT
    ta.ProjectId,
    ta.TaskId,
    ta.ResourceId,
    ta.TaskAssignmentId
    FROM [~ResourceDemandItems] i WITH (NOLOCK)
    INNER JOIN TaskAssignment ta WITH (NOLOCK)
        ON ta.TaskAssignmentId = i.Item_Name_Id
        AND ta.Deleted = 0x0
        AND ta.PlannedStart = i.Item_PlannedStart
        AND ta.PlannedFinish = i.Item_PlannedFinish
        AND ta.PlannedHours = 
            CASE
                WHEN @PNDUnit = @PNDUnitDays
                THEN i.Item_PlannedHours * i.ConversionToDay
                ELSE i.Item_PlannedHours
            END
    WHERE
        i.EntityType = @AssignmentType
        AND i.SystemAction <> @SystemActionDelete
        AND i.UserAction = @UserActionUpdate
UNION
SELECT
    ta.ProjectId,
    ta.TaskId,
    ta.ResourceId,
    ta.TaskAssignmentId
    FROM [~RSWDependencyAssignments] da WITH (NOLOCK)
    INNER JOIN TaskAssignment ta WITH (NOLOCK)
        ON ta.TaskAssignmentId = da.AssignmentId
        AND ta.Deleted = 0x0
        AND ta.PlannedStart = da.PlannedStart
        AND ta.PlannedFinish = da.PlannedFinish
        AND ta.PlannedHours =
            CASE
                WHEN @PNDUnit = @PNDUnitDays
                THEN da.PlannedEffort * ta.ConversionToDay
                ELSE da.PlannedEffort
            END
    WHERE
        da.Changed = 0x1;
";

        /// <summary>
        /// Query gets clone source of assignments that are created during saving, which must save
        /// after merging logic and updating logic, otherwise there're some records don't exist
        /// yet in saving table. And with source assignmnets, the application calculates proper type
        /// to duplicate their additional data such as ConfigurableFields after saving these new cloned
        /// </summary>
        private const string GetClonedAssignmentQuery = @"
SELECT
    SourceAssignmentId,
    AssignmentId
    FROM @NewAssignment;
";

        /// <summary>
        /// Last result set of the batch, read second in SaveTaskAssignment and turned into Modified
        /// changes. It unions three sources: live assignments behind staged 'U' rows that are not
        /// system-deleted, the existing assignments that new rows were merged into, and
        /// dependency-changed assignments that no merge covers. UNION removes duplicates, so an
        /// assignment that is both user-updated and dependency-changed appears once. It runs after
        /// the soft deletes, so the Deleted = 0 joins skip assignments removed earlier in the same
        /// batch. New clones are not in this set; they come back only through the clone result set.
        /// </summary>
        private const string GetUpdatedAssignmentQuery = @"
SELECT
    ta.TaskAssignmentId AS EntityId
    FROM [~ResourceDemandItems] i WITH (NOLOCK)
    INNER JOIN TaskAssignment ta WITH (NOLOCK)
        ON ta.TaskAssignmentId = i.Item_Name_Id
        AND ta.Deleted = 0x0
    WHERE
        i.EntityType = @AssignmentType
        AND i.SystemAction <> @SystemActionDelete
        AND i.UserAction = @UserActionUpdate
UNION
SELECT
    ma.TaskAssignmentId AS EntityId
    FROM @MergeAssignment ma
UNION
SELECT
    ta.TaskAssignmentId AS EntityId
    FROM [~RSWDependencyAssignments] da WITH (NOLOCK)
    INNER JOIN TaskAssignment ta WITH (NOLOCK)
        ON ta.TaskAssignmentId = da.AssignmentId
        AND ta.Deleted = 0x0
    WHERE da.Changed = 0x1
        AND NOT EXISTS(
            SELECT
                TOP 1 1
                FROM @MergeAssignment ma
                WHERE
                    ma.TaskAssignmentId = da.AssignmentId);
";

        /// <summary>
        /// Query deletes task assignments by source re-assign setting
        /// </summary>
        private const string DeleteAssignmentQuery = @"
UPDATE TaskAssignment
SET
    Deleted = 0x01,
    UpdatedOn = @Now,
    UpdatedBy = @ResourceId
    FROM [~ResourceDemandItems] i WITH (NOLOCK)
    INNER JOIN TaskAssignment ta WITH (NOLOCK)
        ON i.Item_Name_Id = ta.TaskAssignmentId
        AND ta.Deleted = 0x0
    WHERE i.UserAction = @UserActionUpdate
        AND i.SystemAction = @SystemActionDelete
        AND Item_PlannedHours = 0;

DELETE TaskAssignmentHistory
    FROM [~ResourceDemandItems] i WITH (NOLOCK)
    INNER JOIN TaskAssignment ta WITH (NOLOCK)
        ON i.Item_Name_Id = ta.TaskAssignmentId
        AND ta.Deleted = 0x1
    INNER JOIN TaskAssignmentHistory tah WITH (NOLOCK)
        ON ta.TaskId = tah.TaskId
        AND ta.ResourceId = tah.ResourceId
    WHERE i.UserAction = @UserActionUpdate
        AND i.SystemAction = @SystemActionDelete
        AND Item_PlannedHours = 0;
";

        /// <summary>
        /// Query inserts task assignments
        /// </summary>
        private const string InsertAssignmentQuery = @"
INSERT INTO TaskAssignment
(
    CustomerId,
    EngagementId,
    ProjectId,
    TaskId,
    TaskAssignmentId,
    GlobalWorkgroupId,
    WorkgroupId,
    ResourceId,
    PlannedStart,
    PlannedFinish,
    PlannedHours,
    LoadingMethod,
    ForecastStart,
    ForecastFinish,
    RemainingHours,
    ActualStart,
    ActualFinish,
    ActualHours,
    PercentComplete,
	BillingRole,
    FunctionId,
    IncludeInRD,
    Locked,
    SoftBooked,
    ManagerComment,
    TaskStatus,
    Statused,
    StatusDate,
    ChangeDate,
    MSP_ProjectID,
    MSP_AssignmentUniqueID,
    ConversionToDay,
    WorkingDays,
    WorkingDaysRemaining,
    CreatedOn,
    CreatedBy,
    UpdatedOn,
    UpdatedBy,
    Deleted,
    RestrictTimePlannedDates,
    RestrictTimePlannedEfforts
)
SELECT
    ta.CustomerId,
    ta.EngagementId,
    ta.ProjectId,
    ta.TaskId,
    a.AssignmentId,
    w.GlobalWorkgroupID,
    rw.WorkGroupId,
    a.ResourceId,
    i.Item_PlannedStart,
    i.Item_PlannedFinish,
    CASE
        WHEN @PNDUnit = @PNDUnitDays
        THEN i.Item_PlannedHours * i.ConversionToDay
        ELSE i.Item_PlannedHours
    END,
    i.Item_LoadingMethodId,
    i.Item_PlannedStart,
    i.Item_PlannedFinish,
    CASE WHEN i.Item_Completed = 0x01
        THEN 0
        ELSE
            CASE
                WHEN @PNDUnit = @PNDUnitDays
                THEN i.Item_PlannedHours * i.ConversionToDay
                ELSE i.Item_PlannedHours
            END
    END,
    NULL,
    NULL,
    0,
    CASE 
        WHEN i.Item_Completed = 0x01
        THEN 100
        ELSE 0
    END,
    ta.BillingRole,
    ta.FunctionId,
    CASE WHEN ISNULL(cp.Mandatory,0)=0  THEN  i.Item_IncludeInRD ELSE 0x1 END,
    i.Item_Locked,
    i.Item_SoftBooked,
    ta.ManagerComment,
    CASE 
        WHEN i.Item_Completed = 0x01
        THEN 'C'
        ELSE NULL
    END,
    0x0,
    NULL,
    NULL,
    ta.MSP_ProjectID,
    NULL,
    i.ConversionToDay,
    i.Duration,
    i.Duration,
    @Now,
    @ResourceId,
    @Now,
    @ResourceId,
    0x0,
    CASE WHEN @TimeEntryRestrictionsEnabled = 0x1 THEN ta.RestrictTimePlannedDates ELSE 0x0 END AS TimeEntryRestrictionsEnabled,
    CASE WHEN @TimeEntryRestrictionsEnabled = 0x1 THEN ta.RestrictTimePlannedEfforts ELSE 0x0 END AS RestrictTimePlannedEfforts
    FROM @NewAssignment a
    INNER JOIN [~ResourceDemandItems] i WITH (NOLOCK)
        ON a.AssignmentId = i.Item_Name_Id
    INNER JOIN TaskAssignment ta WITH (NOLOCK)
        ON a.SourceAssignmentId = ta.TaskAssignmentId
        AND ta.Deleted = 0x0
    INNER JOIN ResourceWorkgroup rw  WITH (NOLOCK)
        ON a.ResourceId = rw.ResourceId
    INNER JOIN Workgroup w WITH (NOLOCK)
        ON w.WorkgroupId = rw.WorkgroupId
    LEFT JOIN CPMetadata cp WITH (NOLOCK) 
        ON cp.Entity = 'TaskAssignment' AND cp.Field = 'IncludeInRD'
    WHERE
        NOT EXISTS(
            SELECT
                TOP 1 1
                FROM TaskAssignment ta WITH (NOLOCK)
                WHERE
                    ta.TaskAssignmentid = a.AssignmentId);
";

        /// <summary>
        /// Query inserts qualification
        /// </summary>
        private const string InsertQualificationQuery = @"INSERT INTO ProjectedResourceCategory
(ProjectedResourceCategoryId,
 EntityId,
 CategoryCode,
 Mandatory,
 Deleted,
 CreatedOn,
 CreatedBy,
 UpdatedOn,
 UpdatedBy
)
       SELECT NEWID(),
              a.AssignmentId,
              pc.CategoryCode,
              pc.Mandatory,
              pc.Deleted,
              @Now,
              @ResourceId,
              @Now,
              @ResourceId
       FROM ProjectedResourceCategory pc WITH (NOLOCK)
            INNER JOIN @NewAssignment a ON pc.EntityId = a.SourceAssignmentId
                                           AND pc.Deleted = 0x0;
INSERT INTO ProjectedResourceSkill
(ProjectedResourceSkillId,
 EntityId,
 SkillCategoryCode,
 SkillCode,
 Mandatory,
 Deleted,
 CreatedOn,
 CreatedBy,
 UpdatedOn,
 UpdatedBy
)
       SELECT NEWID(),
              a.AssignmentId,
              pr.SkillCategoryCode,
              pr.SkillCode,
              pr.Mandatory,
              pr.Deleted,
              @Now,
              @ResourceId,
              @Now,
              @ResourceId
       FROM ProjectedResourceSkill pr WITH (NOLOCK)
            INNER JOIN @NewAssignment a ON pr.EntityId = a.SourceAssignmentId
                                           AND pr.Deleted = 0x0;
INSERT INTO ProjectedResourceCompetency
(ProjectedResourceCompetencyID,
 EntityID,
 SkillCategoryCode,
 SkillCode,
 CompetencyCode,
 Deleted,
 Mandatory,
 CreatedOn,
 CreatedBy,
 UpdatedOn,
 UpdatedBy
)
       SELECT NEWID(),
              a.AssignmentId,
              pc.SkillCategoryCode,
              pc.SkillCode,
              pc.CompetencyCode,
              pc.Deleted,
              pc.Mandatory,
              @Now,
              @ResourceId,
              @Now,
              @ResourceId
       FROM ProjectedResourceCompetency pc WITH (NOLOCK)
            INNER JOIN @NewAssignment a ON pc.EntityId = a.SourceAssignmentId
                                           AND pc.Deleted = 0x0;";

        /// <summary>
        /// Query inserts tasak assignment work defaults
        /// </summary>
        private const string InsertAssignmentWorkDefaultsQuery = @"
INSERT INTO TaskAssignmentWorkDefaults
(
    TaskAssignmentID,
    WorkLocationGroupID,
    WorkLocationID,
    WorkCodeCategoryID,
    WorkCodeID,
    AllowTALocOverride,
    AllowTAWorkCodeOverride
)
SELECT 
    a.AssignmentId,
    tawd.WorkLocationGroupID,
    tawd.WorkLocationID,
    tawd.WorkCodeCategoryID,
    tawd.WorkCodeID,
    tawd.AllowTALocOverride,
    tawd.AllowTAWorkCodeOverride
    FROM @NewAssignment a
    INNER JOIN TaskAssignmentWorkDefaults tawd WITH (NOLOCK)
        ON a.SourceAssignmentId = tawd.TaskAssignmentID
    WHERE
        NOT EXISTS(
            SELECT
                TOP 1 1
                FROM TaskAssignmentworkdefaults wd WITH (NOLOCK)
                WHERE
                    wd.TaskAssignmentID = a.AssignmentId);
";

        /// <summary>
        /// Query locks task assignment after saving for source re-assign
        /// </summary>
        private const string LockAssignmentQuery = @"
IF @LockAssignment = 0x01
BEGIN
    UPDATE [~ResourceDemandItems]
    SET
        Item_Locked = @LockAssignment
    FROM [~ResourceDemandItems] i WITH (NOLOCK)
        INNER JOIN TaskAssignment ta WITH (NOLOCK)
            ON ta.TaskAssignmentId = i.Item_Name_Id
            AND ta.Deleted = 0x0
            AND ta.PlannedHours <> i.Item_PlannedHours
		CROSS APPLY (SELECT MAX(ID) AS MaxId
             FROM DemandItems di WITH (NOLOCK)
             WHERE di.EntityId = ta.TaskAssignmentId
		  ) tt
	WHERE
            i.EntityType = @AssignmentType
            AND i.SystemAction <> @SystemActionDelete
            AND i.UserAction = @UserActionUpdate
            AND i.Item_Locked = ta.Locked
	        AND i.Item_LoadingMethodId IN (0, 1, 2)
	        AND NOT EXISTS(SELECT TOP 1 1 FROM [~ResourceDemandDailyDistribution] dd WITH (NOLOCK) 
		      WHERE i.Item_Name_Id = dd.EntityId AND dd.DemandDate >= i.CurrentFPDate)
			AND EXISTS(SELECT TOP 1 1 FROM DailyDistribution edd WITH (NOLOCK) 
		      WHERE tt.MaxId = edd.ID AND edd.DemandDate >= i.CurrentFPDate);
    UPDATE [~ResourceDemandItems]
    SET
        Item_Locked = @LockAssignment
    FROM [~ResourceDemandItems] i WITH (NOLOCK)
        INNER JOIN TaskAssignment ta WITH (NOLOCK)
            ON ta.TaskAssignmentId = i.Item_Name_Id
            AND ta.Deleted = 0x0
            AND ta.PlannedHours > 0
            AND i.Item_PlannedHours = 0
	WHERE
            i.EntityType = @AssignmentType
            AND i.SystemAction <> @SystemActionDelete
            AND i.UserAction = @UserActionUpdate
            AND i.Item_Locked = ta.Locked
	        AND i.Item_LoadingMethodId IN (3, 4)
	        AND NOT EXISTS(SELECT TOP 1 1 FROM [~ResourceDemandDailyDistribution] dd WITH (NOLOCK)
		      WHERE i.Item_Name_Id = dd.EntityId);
END;
";

        /// <summary>
        /// Query merges task assignment if Merge duplicate entries enabled
        /// </summary>
        private const string MergeAssignmentQuery = @"
INSERT INTO TaskStatusHistory 
(
    TaskStatusId, 
    TaskAssignmentId, 
    ForecastStart, 
    ForecastFinish, 
    RemainingHours, 
    PercentComplete, 
    LastStatusDate,  
    CreatedBy, 
    CreatedOn 
)
SELECT  
    newId(), 
    ta.TaskAssignmentId,
    ta.ForecastStart, 
    ta.ForecastFinish, 
    0, 
    100, 
    @Now, 
    @ResourceId, 
    @Now 
    FROM @MergeAssignment ma 
    INNER JOIN [~ResourceDemandItems] i WITH (NOLOCK)
        ON i.Item_Name_Id = ma.AssignmentId
    INNER JOIN TaskAssignment ta WITH (NOLOCK)
        ON ma.TaskAssignmentId = ta.TaskAssignmentId
        AND ta.Deleted = 0x00
        AND ISNULL(ta.TaskStatus, '') <> 'C'
    WHERE i.Item_Completed = 0x01;

WITH CT_Time(TaskId,
             ResourceId,
             MinTimeDate,
             MaxTimeDate)
     AS (SELECT acc.TaskId,
                acc.ResourceId,
                CASE
                    WHEN acc.TaskStatus = 'C'
                    THEN ISNULL(t.MinTimeDate, @NowDate)
                    ELSE ta.ActualStart
                END MinTimeDate,
                CASE
                    WHEN acc.TaskStatus = 'C'
                    THEN ISNULL(t.MaxTimeDate, @NowDate)
                    ELSE NULL
                END MaxTimeDate
         FROM @AssignmentCompletedChanged acc
              LEFT JOIN TaskAssignment ta WITH (NOLOCK) ON acc.TaskId = ta.TaskId
                                                           AND acc.ResourceId = ta.ResourceId
                                                           AND ta.Deleted = 0x1
              OUTER APPLY
         (
             SELECT MIN(t.TimeDate) MinTimeDate,
                    MAX(t.TimeDate) MaxTimeDate
             FROM Time t WITH (NOLOCK)
             WHERE acc.TaskId = t.TaskId
                   AND acc.ResourceId = t.ResourceId
         ) t)

UPDATE TaskAssignment
  SET
      PlannedStart = i.Item_PlannedStart,
      PlannedFinish = i.Item_PlannedFinish,
      PlannedHours = CASE
                         WHEN @PNDUnit = @PNDUnitDays
                         THEN i.Item_PlannedHours * i.ConversionToDay
                         ELSE i.Item_PlannedHours
                     END,
      LoadingMethod = i.Item_LoadingMethodId,
      PercentComplete = CASE
                            WHEN i.Item_Completed = ma.TaskAssignmentCompleted
                            THEN ta.PercentComplete
                            ELSE CASE
                                     WHEN i.Item_Completed = 0x01
                                     THEN 100
                                     ELSE 99
                                 END
                        END,
      TaskStatus = CASE
                       WHEN i.Item_Completed = ma.TaskAssignmentCompleted
                       THEN ta.TaskStatus
                       ELSE CASE
                                WHEN i.Item_Completed = 0x01
                                THEN 'C'
                                ELSE 'A'
                            END
                   END,
      Statused = CASE
                     WHEN i.Item_Completed = ma.TaskAssignmentCompleted
                     THEN ta.Statused
                     ELSE CASE
                              WHEN i.Item_Completed = 0x01
                              THEN 0x1
                              ELSE ta.Statused
                          END
                 END,
      StatusDate = CASE
                       WHEN i.Item_Completed = ma.TaskAssignmentCompleted
                       THEN ta.StatusDate
                       ELSE CASE
                                WHEN i.Item_Completed = 0x01
                                THEN @Now
                                ELSE ta.StatusDate
                            END
                   END,
      RemainingHours = CASE
                           WHEN i.Item_Completed = ma.TaskAssignmentCompleted
                           THEN CASE
                                    WHEN (ISNULL(ta.PercentComplete,0) <> 100  AND  ta.Statused =0x00) 
                                    THEN CASE
                                             WHEN @PNDUnit = @PNDUnitDays
                                             THEN i.Item_PlannedHours * i.ConversionToDay
                                             ELSE i.Item_PlannedHours
                                         END
                                    ELSE ta.RemainingHours
                                END
                           ELSE CASE
                                    WHEN i.Item_Completed = 0x01
                                    THEN 0
                                    ELSE 1
                                END
                       END,
      ForecastStart = CASE
                          WHEN i.Item_Completed = ma.TaskAssignmentCompleted
                          THEN CASE
                                   WHEN (ISNULL(ta.PercentComplete,0) <> 100  AND  ta.Statused =0x00) 
                                   THEN i.Item_PlannedStart
                                   ELSE ta.ForecastStart
                               END
                          ELSE ta.ForecastStart
                      END,
      ForecastFinish = CASE
                           WHEN i.Item_Completed = ma.TaskAssignmentCompleted
                           THEN CASE
                                    WHEN (ISNULL(ta.PercentComplete,0) <> 100  AND  ta.Statused =0x00) 
                                    THEN i.Item_PlannedFinish
                                    ELSE ta.ForecastFinish
                                END
                           ELSE ta.ForecastFinish
                       END,
      ActualStart = CASE
                        WHEN i.Item_Completed = ma.TaskAssignmentCompleted
                        THEN ta.ActualStart
                        ELSE t.MinTimeDate
                    END,
      ActualFinish = CASE
                         WHEN i.Item_Completed = ma.TaskAssignmentCompleted
                         THEN ta.ActualFinish
                         ELSE t.MaxTimeDate
                     END,
      Locked = i.Item_Locked,
      SoftBooked = i.Item_SoftBooked,
      IncludeInRD =CASE WHEN ISNULL(cp.Mandatory,0)=0  THEN  i.Item_IncludeInRD ELSE 0x1 END,
      ConversionToDay = i.ConversionToDay,
      WorkingDays = i.Duration,
      WorkingDaysUpdatedOn = @Now,
      UpdatedOn = @Now,
      UpdatedBy = @ResourceId
FROM @MergeAssignment ma
     INNER JOIN [~ResourceDemandItems] i WITH (NOLOCK) ON i.Item_Name_Id = ma.AssignmentId
     INNER JOIN TaskAssignment ta WITH (NOLOCK) ON ma.TaskAssignmentId = ta.TaskAssignmentId
                                                   AND ta.Deleted = 0x0
     LEFT OUTER JOIN CT_Time t ON ta.TaskId = t.TaskId
                                  AND ta.ResourceId = t.ResourceId
     LEFT JOIN CPMetadata cp WITH (NOLOCK) ON cp.Entity = 'TaskAssignment' AND cp.Field = 'IncludeInRD';
";

        /// <summary>
        /// Query saves task assignment daily distribution
        /// </summary>
        private const string SaveAssignmentDailyDistributionQuery = @"
DECLARE @AssignmentVisible TABLE
(
    AssignmentId        UNIQUEIDENTIFIER,
    Id                  BIGINT Identity
);

CREATE TABLE #tmpDemandItems 
(
	ID BigInt,
	EntityID UNIQUEIDENTIFIER
    PRIMARY KEY(EntityID)
);

CREATE TABLE #tmpDailyDistribution
(
	TaskAssignmentId UNIQUEIDENTIFIER,
	DemandHours NUMERIC(12,5) Default 0,
	DemandDate Date
	PRIMARY KEY(TaskAssignmentId, DemandDate)
);

INSERT INTO @AssignmentVisible(AssignmentId)
SELECT i.Item_Name_Id
FROM [~ResourceDemandItems] i WITH (NOLOCK)
    INNER JOIN TaskAssignment ta WITH (NOLOCK) ON ta.TaskAssignmentId = i.Item_Name_Id
                                                    AND ta.Deleted = 0x0
WHERE i.EntityType = @AssignmentType
        AND i.UserAction = @UserActionUpdate
UNION
SELECT ma.TaskAssignmentId
FROM @MergeAssignment ma
UNION
SELECT a.AssignmentId
FROM @NewAssignment a;

Insert into #tmpDailyDistribution(TaskAssignmentId, DemandDate, DemandHours)
SELECT a.AssignmentId,
        dd.DemandDate,
        CASE
            WHEN @PNDUnit = @PNDUnitDays
            THEN dd.Effort * i.ConversionToDay
            ELSE dd.Effort
        END
FROM [~ResourceDemandItems] i WITH (NOLOCK)
    INNER JOIN @AssignmentVisible a ON i.Item_Name_Id = a.AssignmentId
    INNER JOIN [~ResourceDemandDailyDistribution] dd WITH (NOLOCK) ON i.Item_Name_Id = dd.EntityId AND dd.Effort <> 0
WHERE i.EntityType = @AssignmentType
        AND i.UserAction = @UserActionUpdate
UNION
SELECT na.AssignmentId,
        dd.DemandDate,
        CASE
            WHEN @PNDUnit = @PNDUnitDays
            THEN dd.Effort * i.ConversionToDay
            ELSE dd.Effort
        END
FROM @NewAssignment na
    INNER JOIN [~ResourceDemandItems] i WITH (NOLOCK) ON na.AssignmentId = i.Item_Name_Id
    INNER JOIN @AssignmentVisible a ON na.AssignmentId = a.AssignmentId
    INNER JOIN [~ResourceDemandDailyDistribution] dd WITH (NOLOCK) ON i.Item_Name_Id = dd.EntityId AND dd.Effort <> 0
UNION
SELECT ma.TaskAssignmentId,
        dd.DemandDate,
        CASE
            WHEN @PNDUnit = @PNDUnitDays
            THEN dd.Effort * i.ConversionToDay
            ELSE dd.Effort
        END
FROM @MergeAssignment ma
    INNER JOIN @AssignmentVisible a ON ma.TaskAssignmentId = a.AssignmentId
    INNER JOIN [~ResourceDemandItems] i WITH (NOLOCK) ON ma.AssignmentId = i.Item_Name_Id
    INNER JOIN [~ResourceDemandDailyDistribution] dd WITH (NOLOCK) ON ma.AssignmentId = dd.EntityId AND dd.Effort <> 0;

BEGIN TRAN;
INSERT INTO DemandItems(EntityId)
OUTPUT INSERTED.ID, INSERTED.EntityId Into #tmpDemandItems
SELECT a.AssignmentId FROM @AssignmentVisible a;

INSERT INTO DailyDistribution (Id, DemandDate, DemandHours)
Select di.Id, dd.DemandDate, dd.DemandHours
From #tmpDailyDistribution dd
INNER JOIN #tmpDemandItems di on di.EntityId = dd.TaskAssignmentId
Order by dd.TaskAssignmentId, dd.DemandDate;
COMMIT TRAN;

";

        /// <summary>
        /// Query saves task assignment dailu ditsribution for dependency hidden logic
        /// </summary>
        private const string SaveHiddenAssignmentDailyDistributionQuery = @"
DECLARE @AssignmentHidden TABLE
(AssignmentId UNIQUEIDENTIFIER,
 Id           BIGINT IDENTITY
);

CREATE TABLE #tmpDemandItemsHidden
(
	ID BigInt,
	EntityID UNIQUEIDENTIFIER
    PRIMARY KEY(EntityID)
);

CREATE TABLE #tmpDailyDistributionHidden
(
	TaskAssignmentId UNIQUEIDENTIFIER,
	DemandHours NUMERIC(12,5) Default 0,
	DemandDate Date
	PRIMARY KEY(TaskAssignmentId, DemandDate)
);

INSERT INTO @AssignmentHidden(AssignmentId)
SELECT da.AssignmentId
FROM [~RSWDependencyAssignments] da WITH (NOLOCK)
    INNER JOIN TaskAssignment ta WITH (NOLOCK) ON ta.TaskAssignmentId = da.AssignmentId
                                                    AND ta.Deleted = 0x0
WHERE da.Changed = 0x1
        AND NOT EXISTS
(
    SELECT TOP 1 1
    FROM @MergeAssignment ma
    WHERE ma.TaskAssignmentId = da.AssignmentId
);

Insert into #tmpDailyDistributionHidden(TaskAssignmentId, DemandDate, DemandHours)
SELECT da.AssignmentId,
        dd.DemandDate,
        CASE
            WHEN @PNDUnit = @PNDUnitDays
            THEN dd.Effort * ta.ConversionToDay
            ELSE dd.Effort
        END
FROM [~RSWDependencyAssignments] da WITH (NOLOCK)
    INNER JOIN @AssignmentHidden a ON da.AssignmentId = a.AssignmentId
    INNER JOIN TaskAssignment ta WITH (NOLOCK) ON ta.TaskAssignmentId = da.AssignmentId
                                                    AND ta.Deleted = 0x0
    INNER JOIN [~ResourceDemandDailyDistribution] dd WITH (NOLOCK) ON da.AssignmentId = dd.EntityId
WHERE da.Changed = 0x1;

BEGIN TRAN;
INSERT INTO DemandItems(EntityId)
OUTPUT INSERTED.ID, INSERTED.EntityId Into #tmpDemandItemsHidden
SELECT a.AssignmentId FROM @AssignmentHidden a;

INSERT INTO DailyDistribution (Id, DemandDate, DemandHours)
Select di.Id, dd.DemandDate, dd.DemandHours
From #tmpDailyDistributionHidden dd
INNER JOIN #tmpDemandItemsHidden di on di.EntityId = dd.TaskAssignmentId
Order by dd.TaskAssignmentId, dd.DemandDate;
COMMIT TRAN;
";

        /// <summary>
        /// Query updates task assignments
        /// </summary>
        private const string UpdateAssignmentQuery = @"
INSERT INTO TaskStatusHistory 
(
    TaskStatusId, 
    TaskAssignmentId, 
    ForecastStart, 
    ForecastFinish, 
    RemainingHours, 
    PercentComplete, 
    LastStatusDate, 
    CreatedBy, 
    CreatedOn 
)
SELECT  
    newId(), 
    ta.TaskAssignmentId,
    ta.ForecastStart, 
    ta.ForecastFinish, 
    0, 
    100, 
    @Now, 
    @ResourceId, 
    @Now 
    FROM [~ResourceDemandItems] i WITH (NOLOCK)
    INNER JOIN TaskAssignment ta WITH (NOLOCK)
        ON ta.TaskAssignmentId = i.Item_Name_Id
        AND ta.Deleted = 0x00
        AND ISNULL(ta.TaskStatus, '') <> 'C'
    WHERE
        i.EntityType = @AssignmentType
        AND i.Item_Completed = 0x01
        AND i.SystemAction <> @SystemActionDelete
        AND i.UserAction = @UserActionUpdate;

WITH CT_Time(TaskId,
             ResourceId,
             MinTimeDate,
             MaxTimeDate)
     AS (SELECT acc.TaskId,
                acc.ResourceId,
                CASE
                    WHEN acc.TaskStatus = 'C'
                    THEN ISNULL(t.MinTimeDate, @NowDate)
                    ELSE ta.ActualStart
                END MinTimeDate,
                CASE
                    WHEN acc.TaskStatus = 'C'
                    THEN ISNULL(t.MaxTimeDate, @NowDate)
                    ELSE NULL
                END MaxTimeDate
         FROM @AssignmentCompletedChanged acc
              LEFT JOIN TaskAssignment ta WITH (NOLOCK) ON acc.TaskId = ta.TaskId
                                                           AND acc.ResourceId = ta.ResourceId
                                                           AND ta.Deleted = 0x1
              OUTER APPLY
         (
             SELECT MIN(t.TimeDate) MinTimeDate,
                    MAX(t.TimeDate) MaxTimeDate
             FROM Time t WITH (NOLOCK)
             WHERE acc.TaskId = t.TaskId
                   AND acc.ResourceId = t.ResourceId
         ) t)

UPDATE TaskAssignment
  SET
      PlannedStart = i.Item_PlannedStart,
      PlannedFinish = i.Item_PlannedFinish,
      PlannedHours = CASE
                         WHEN @PNDUnit = @PNDUnitDays
                         THEN i.Item_PlannedHours * i.ConversionToDay
                         ELSE i.Item_PlannedHours
                     END,
      LoadingMethod = i.Item_LoadingMethodId,
      ConversionToDay = i.ConversionToDay,
      WorkingDays = i.Duration,
      WorkingDaysUpdatedOn = @Now,
      PercentComplete = CASE
                            WHEN ch.AssignmentId IS NULL
                            THEN ta.PercentComplete
                            ELSE CASE
                                     WHEN i.Item_Completed = 0x01
                                     THEN 100
                                     ELSE 99
                                 END
                        END,
      TaskStatus = CASE
                       WHEN ch.AssignmentId IS NULL
                       THEN ta.TaskStatus
                       ELSE CASE
                                WHEN i.Item_Completed = 0x01
                                THEN 'C'
                                ELSE 'A'
                            END
                   END,
      Statused = CASE
                     WHEN ch.AssignmentId IS NULL
                     THEN ta.Statused
                     ELSE CASE
                              WHEN i.Item_Completed = 0x01
                              THEN 0x01
                              ELSE ta.Statused
                          END
                 END,
      StatusDate = CASE
                       WHEN ch.AssignmentId IS NULL
                       THEN ta.StatusDate
                       ELSE CASE
                                WHEN i.Item_Completed = 0x01
                                THEN @Now
                                ELSE ta.StatusDate
                            END
                   END,
      RemainingHours = CASE
                           WHEN ch.AssignmentId IS NULL
                           THEN CASE
                                    WHEN (ISNULL(ta.PercentComplete,0) <> 100  AND  ta.Statused =0x00) 
                                    THEN CASE
                                             WHEN @PNDUnit = @PNDUnitDays
                                             THEN i.Item_PlannedHours * i.ConversionToDay
                                             ELSE i.Item_PlannedHours
                                         END
                                    ELSE ta.RemainingHours
                                END
                           ELSE CASE
                                    WHEN i.Item_Completed = 0x01
                                    THEN 0
                                    ELSE 1
                                END
                       END,
      ForecastStart = CASE
                          WHEN ch.AssignmentId IS NULL
                          THEN CASE
                                   WHEN (ISNULL(ta.PercentComplete,0) <> 100  AND  ta.Statused =0x00) 
                                   THEN i.Item_PlannedStart
                                   ELSE ta.ForecastStart
                               END
                          ELSE ta.ForecastStart
                      END,
      ForecastFinish = CASE
                           WHEN ch.AssignmentId IS NULL
                           THEN CASE
                                    WHEN (ISNULL(ta.PercentComplete,0) <> 100  AND  ta.Statused =0x00) 
                                    THEN i.Item_PlannedFinish
                                    ELSE ta.ForecastFinish
                                END
                           ELSE ta.ForecastFinish
                       END,
      ActualStart = CASE
                        WHEN ch.AssignmentId IS NULL
                        THEN ta.ActualStart
                        ELSE t.MinTimeDate
                    END,
      ActualFinish = CASE
                         WHEN ch.AssignmentId IS NULL
                         THEN ta.ActualFinish
                         ELSE t.MaxTimeDate
                     END,
      Locked = i.Item_Locked,
      SoftBooked = i.Item_SoftBooked,
      IncludeInRD =CASE WHEN ISNULL(cp.Mandatory,0)=0  THEN  i.Item_IncludeInRD ELSE 0x1 END,
      UpdatedOn = @Now,
      UpdatedBy = @ResourceId
FROM [~ResourceDemandItems] i WITH (NOLOCK)
     INNER JOIN TaskAssignment ta WITH (NOLOCK) ON ta.TaskAssignmentId = i.Item_Name_Id
                                                   AND ta.Deleted = 0x0
     LEFT OUTER JOIN @AssignmentCompletedChanged ch ON ch.AssignmentId = i.Item_Name_Id
     LEFT OUTER JOIN CT_Time t ON ta.TaskId = t.TaskId
                                  AND ta.ResourceId = t.ResourceId
     LEFT JOIN CPMetadata cp WITH (NOLOCK) ON cp.Entity = 'TaskAssignment' AND cp.Field = 'IncludeInRD'
WHERE i.EntityType = @AssignmentType
      AND i.SystemAction <> @SystemActionDelete
      AND i.UserAction = @UserActionUpdate;
";

        /// <summary>
        /// Query updates task assignment for dependency hidden
        /// </summary>
        private const string UpdateHiddenAssignmentQuery = @"
UPDATE TaskAssignment
  SET
      PlannedStart = da.PlannedStart,
      PlannedFinish = da.PlannedFinish,
      PlannedHours = CASE
                         WHEN @PNDUnit = @PNDUnitDays
                         THEN da.PlannedEffort * ta.ConversionToDay
                         ELSE da.PlannedEffort
                     END,
      RemainingHours = CASE
                           WHEN (ISNULL(ta.PercentComplete,0) <> 100  AND  ta.Statused =0x00) 
                           THEN CASE
                                    WHEN @PNDUnit = @PNDUnitDays
                                    THEN da.PlannedEffort * ta.ConversionToDay
                                    ELSE da.PlannedEffort
                                END
                           ELSE ta.RemainingHours
                       END,
      ForecastStart = CASE
                          WHEN (ISNULL(ta.PercentComplete,0) <> 100  AND  ta.Statused =0x00) 
                          THEN da.PlannedStart
                          ELSE ta.ForecastStart
                      END,
      ForecastFinish = CASE
                           WHEN (ISNULL(ta.PercentComplete,0) <> 100  AND  ta.Statused =0x00) 
                           THEN da.PlannedFinish
                           ELSE ta.ForecastFinish
                       END,
      WorkingDays = da.Duration,
      WorkingDaysUpdatedOn = @Now,
      UpdatedOn = @Now,
      UpdatedBy = @ResourceId
FROM [~RSWDependencyAssignments] da WITH (NOLOCK)
     INNER JOIN TaskAssignment ta WITH (NOLOCK) ON ta.TaskAssignmentId = da.AssignmentId
                                                   AND ta.Deleted = 0x0
WHERE da.Changed = 0x1
      AND NOT EXISTS
(
    SELECT TOP 1 1
    FROM @MergeAssignment ma
    WHERE ma.TaskAssignmentId = da.AssignmentId
);
";

        /// <summary>
        /// Query updates hidden tasks
        /// </summary>
        private const string UpdateHiddenTaskQuery = @"
UPDATE Tasks
SET
    PlannedStart = dt.PlannedStart,
    PlannedFinish = dt.PlannedFinish,
    Duration = dt.Duration,
    UpdatedOn = @Now,
    UpdatedBy = @ResourceId

    FROM [~RSWDependencyTasks] dt WITH (NOLOCK)
    INNER JOIN Tasks t WITH (NOLOCK)
        ON dt.TaskId = t.TaskId
        AND t.Deleted = 0x0
    WHERE dt.Changed = 0x1
        AND NOT EXISTS(
            SELECT
                TOP 1 1
                FROM [~ResourceDemandItems] i WITH (NOLOCK)
                WHERE
                    i.TaskId = dt.TaskId
                    AND i.EntityType = @AssignmentType
                    AND i.UserAction = @UserActionUpdate)
        AND NOT EXISTS(
            SELECT
                TOP 1 1
                FROM @MergeAssignment ma
                WHERE
                    ma.TaskId = dt.TaskId);
";

        /// <summary>
        /// Query updates tasks
        /// </summary>
        private const string UpdateTaskQuery = @"
WITH asgTask (TaskId)
AS
(
    SELECT
        i.TaskId
        FROM [~ResourceDemandItems] i WITH (NOLOCK)
        WHERE
            i.EntityType = @AssignmentType
            AND i.UserAction = @UserActionUpdate
    UNION
    SELECT
        ma.TaskId
        FROM @MergeAssignment ma
        WHERE
            NOT EXISTS(
                SELECT
                    TOP 1 1
                    FROM [~RSWDependencyTasks] dt WITH (NOLOCK)
                    WHERE
                        dt.Changed = 0x1
                        AND ma.TaskId = dt.TaskId)
    UNION
    SELECT
        na.TaskId
        FROM @NewAssignment na
)
UPDATE Tasks
SET
    PlannedStart = ISNULL(tt.PlannedStart, t.PlannedStart),
    PlannedFinish = ISNULL(tt.PlannedFinish, t.PlannedFinish),
    PlannedHours =
        CASE
            WHEN t.OpenTask = 0x1
            THEN t.PlannedHours
            ELSE ISNULL(tt.PlannedHours, t.PlannedHours)
        END,
    PlannedDays =
        CASE
            WHEN t.OpenTask = 0x1
            THEN t.PlannedDays
            ELSE ISNULL(tt.PlannedDays, t.PlannedDays)
        END,
    PlannedFTE =
        CASE
            WHEN t.OpenTask = 0x1
            THEN t.PlannedFTE
            ELSE ISNULL(tt.PlannedFTE, t.PlannedFTE)
        END,
    UpdatedOn = @Now,
    UpdatedBy = @ResourceId
    FROM asgTask at
    INNER JOIN Tasks t WITH (NOLOCK)
        ON at.TaskId = t.TaskId
        AND t.Deleted = 0x0
    CROSS APPLY (
        SELECT
            MIN(ta.PlannedStart) AS PlannedStart,
            MAX(ta.PlannedFinish) AS PlannedFinish,
            SUM(ta.PlannedHours) AS PlannedHours,
            SUM(ta.PlannedDays) AS PlannedDays,
            SUM(ta.PlannedFTE) as PlannedFTE
            FROM TaskAssignment ta  WITH (NOLOCK)
            WHERE
                ta.TaskId = t.TaskId
                AND ta.Deleted = 0x0
                AND ISNULL(ta.ResourceId,@NullId) <> @NullId
    ) tt;
";

        #endregion

        #region Private fields

        /// <summary>
        /// Configurable fields repository
        /// </summary>
        private readonly IConfigurableFieldsRepository _configurableFieldsRepository;

        /// <summary>
        /// Connection provider
        /// </summary>
        private readonly IConnectionProvider _connectionProvider;

        /// <summary>
        /// Execution context
        /// </summary>
        private IExecutionContext _executionContext;

        /// <summary>
        /// Sql statements
        /// </summary>
        private readonly IList<string> _sqlStatements = new List<string>();

        #endregion

        #region Constructor

        /// <summary>
        /// Init a new instance of <see cref="TaskAssignmentUpdater"/>
        /// </summary>
        /// <param name="connectionProvider">Connection provider </param>
        /// <param name="configurableFieldsRepository">Configurable field repository</param>
        public TaskAssignmentUpdater(IConnectionProvider connectionProvider,
            IConfigurableFieldsRepository configurableFieldsRepository)
        {
            //validate input
            connectionProvider.ArgumentIsNotNull(nameof(connectionProvider));
            configurableFieldsRepository.ArgumentIsNotNull(nameof(configurableFieldsRepository));

            // The provider is asked for a fresh connection on each save, and that connection is
            // disposed once both result sets of the batch have been read.
            _connectionProvider = connectionProvider;
            // Used only after the batch has finished, to copy configurable field values from each
            // clone source to the assignments created from it.
            _configurableFieldsRepository = configurableFieldsRepository;
        }

        #endregion

        #region Public members

        /// <summary>
        /// Gets demand type of current implementation
        /// updater uses
        /// </summary>
        public DemandType DemandType => DemandType.Assignment;

        /// <summary>
        /// Saves demand changes
        /// </summary>
        public IEnumerable<DemandChange> Save(IExecutionContext executionContext)
        {
            //Validate input
            executionContext.ArgumentIsNotNull(nameof(executionContext));
            // ResourceId becomes the @ResourceId parameter. The batch writes it into every
            // CreatedBy and UpdatedBy column and uses it to pick the worksheet settings cookie, so
            // an empty Guid is rejected before any SQL is built.
            if (executionContext.ResourceId == default(Guid))
            {
                // nameof on a member access yields only the last name, so the exception names
                // "ResourceId" rather than the executionContext parameter.
                throw new ArgumentOutOfRangeException(nameof(executionContext.ResourceId));
            }

            // Kept in a field so that SaveTaskAssignment can read ResourceId for query parsing,
            // the SQL parameter and the clone call without taking it as an argument.
            _executionContext = executionContext;
            // The statement list is an instance field that only grows. Clearing it here stops a
            // second Save on the same instance from resending the earlier segments. Resending them
            // would also declare the same T-SQL variables twice in one batch, which SQL Server
            // rejects.
            _sqlStatements.Clear();
            // SaveTaskAssignment builds a concrete list before returning, so all database work is
            // done by the time this call returns, not when the caller enumerates.
            return SaveTaskAssignment();
        }

        #endregion

        #region Private members

        /// <summary>
        /// Gets cloned source assignment for single updating Time Entry restriction flags and
        /// Qualifictions
        /// </summary>
        private void GetClonedAssignment()
        {
            // Adds the SELECT over @NewAssignment that forms the first result set of the batch. It
            // must stay the first segment that returns rows, because SaveTaskAssignment reads
            // clone pairs before updated ids. Variable assignments and OUTPUT INTO temp tables in
            // the other segments return no rows.
            _sqlStatements.Add(GetClonedAssignmentQuery);
        }

        /// <summary>
        /// Gets updated assignment after save changes to provide informations to re-calculate
        /// dependency
        /// </summary>
        private void GetUpdatedAssignment()
        {
            // Adds the second and last row-returning SELECT. It must follow every write segment so
            // that its joins see the state left by the updates, merges and soft deletes that came
            // before it.
            _sqlStatements.Add(GetUpdatedAssignmentQuery);
        }

        /// <summary>
        /// Delete assignment of source Re-assign setting is set to "Delete"
        /// </summary>
        private void DeleteAssignment()
        {
            // Adds the soft delete, which touches only assignments whose staged row is a user
            // update with a system delete and Item_PlannedHours exactly 0. The first statement
            // sets Deleted = 1, and the second relies on that flag to find the
            // TaskAssignmentHistory rows to remove, matched by task and resource.
            _sqlStatements.Add(DeleteAssignmentQuery);
        }

        /// <summary>
        /// Inserts assignments
        /// </summary>
        private void InsertAssignment()
        {
            // Adds the clone insert. Each @NewAssignment row becomes a TaskAssignment that copies
            // customer, engagement, project, task, billing role, function, comment and MSP project
            // from the source. Its workgroup comes from the new resource's ResourceWorkgroup row
            // and its plan from the staged item. Example: with PNDUnit 'D', Item_PlannedHours 2
            // and ConversionToDay 8, PlannedHours and RemainingHours are 16 and PercentComplete is
            // 0. With Item_Completed set, RemainingHours is 0, PercentComplete 100 and TaskStatus
            // 'C'. Ids that already exist are skipped, and the restriction flags are copied only
            // when ServerSettings enables time entry restrictions.
            _sqlStatements.Add(InsertAssignmentQuery);
        }

        /// <summary>
        /// Inserts assignment qualifications
        /// </summary>
        private void InsertQualifications()
        {
            // Adds copies of each clone source's non-deleted category, skill and competency
            // requirements to the new assignment. Each copy gets a fresh NEWID key and the caller
            // as creator and updater. It joins on @NewAssignment, not on TaskAssignment, so the
            // rows are written from the source ids alone.
            _sqlStatements.Add(InsertQualificationQuery);
        }

        /// <summary>
        /// Inserts work default of assignments
        /// </summary>
        private void InsertAssignmentWorkDefaults()
        {
            // Adds the copy of TaskAssignmentWorkDefaults from each clone source to its new
            // assignment. A target that already has a work-default row is left as it is, and a
            // source with none produces no row.
            _sqlStatements.Add(InsertAssignmentWorkDefaultsQuery);
        }

        /// <summary>
        /// Locks assignment if source re-assign setting is set to "Lock"
        /// </summary>
        private void LockAssignment()
        {
            // Adds the source re-assign lock step, which acts only when the general segment has
            // set @LockAssignment from the worksheet cookie. It sets Item_Locked on staged update
            // rows whose lock flag the user left unchanged. For loading methods 0 to 2, this
            // happens when planned hours differ and the staged distribution has nothing on or
            // after CurrentFPDate while the latest stored snapshot did. For methods 3 and 4, it
            // happens when hours drop from a positive value to zero and no staged distribution
            // remains.
            _sqlStatements.Add(LockAssignmentQuery);
        }

        /// <summary>
        /// Merges assignment if MergeDuplicateAssignment optioin is enabled
        /// </summary>
        private void MergeAssignment()
        {
            // Adds the merge write-back. Each existing assignment matched by a new staged row on
            // task and resource takes that row's plan, lock, soft-booking, conversion and
            // Duration. Completion is compared with TaskAssignmentCompleted, the status captured
            // before any update in this batch. If it flipped to complete, a TaskStatusHistory row
            // with 0 remaining and 100 percent is written first, and the assignment gets 'C', 100,
            // Statused, StatusDate now and 0 remaining. If it flipped back, it gets 'A', 99 and 1
            // remaining.
            _sqlStatements.Add(MergeAssignmentQuery);
        }

        /// <summary>
        /// Icludes general logic
        /// </summary>
        private void PrepareGeneralQuery()
        {
            // Adds the segment that declares the variables and table variables every later segment
            // uses, so it must be first. string.Format replaces the only placeholder, the value of
            // @ZeroOut, with the DoNothing option name. The cookie's sourcereassignoption
            // attribute falls back to that name, and any other value sets @LockAssignment. The
            // segment also fills @MergeAssignment with staged inserts whose task and resource
            // already have a live assignment, and @NewAssignment with the other inserted clones
            // whose source still exists. A literal brace added to GeneralSavingQuery would make
            // the Format call throw.
            _sqlStatements.Add(string.Format(GeneralSavingQuery, SourceReassignOption.DoNothing.ToString()));
        }

        /// <summary>
        /// Inclues query that be executed before saving logic
        /// </summary>
        private void PrepareCalculateBeforeSaveQuery()
        {
            // Adds the pre-save calculation, which changes only staging tables. For each merge, it
            // adds the existing assignment's daily effort into the new staged item. That effort
            // comes from the staged dependency distribution when the existing assignment is
            // dependency-changed. Otherwise it comes from the assignment's latest DemandItems
            // snapshot (highest ID), divided by ConversionToDay when PNDUnit is days. Example: 8
            // stored hours on a date, ConversionToDay 8, unit 'D' and 0.5 staged on that date give
            // 1.5. A date found only in the stored data is inserted.
            _sqlStatements.Add(CalculateBeforeSaveQuery);
        }

        /// <summary>
        /// Includes query that collects assignment IDs that have no change during dependency calculation
        /// </summary>
        private void PrepareNoPlannedChangeAssignment()
        {
            // Adds the search for assignments whose stored plan already equals the new values.
            // These are the staged start, finish and hours for user updates, or the dependency
            // values for changed dependency rows. Staged days are converted before comparing: 2
            // days with ConversionToDay 8 match stored PlannedHours 16. The segment fills
            // @NoPlannedChangeAssignment and returns no rows.
            _sqlStatements.Add(NoPlannedChangeAssignmentQuery);
        }

        /// Query gets record of complete changed
        private void PrepareCompletedChanged()
        {
            // Adds completion propagation. @AssignmentCompletedChanged collects staged updates
            // whose Item_Completed disagrees with the stored TaskStatus, plus every staged insert
            // that is not system-deleted. Uncompleting reopens the task and its ancestors, found
            // by WBS prefix: '1.2.3' matches '1.2' and '1' but not '1.20'. Completing marks the
            // candidate tasks as allowed. A task is then blocked by an uncompleting change on it,
            // another open live assignment, or an open sub-project. An allowed task completes only
            // if no blocked row lies beneath it.
            _sqlStatements.Add(CompletedChangedQuery);
        }

        /// <summary>
        /// Query saves daily distribution
        /// </summary>
        private void SaveAssignmentDailyDistribution()
        {
            // Adds the snapshot writer for live user-updated, merged and new assignments. Non-zero
            // staged daily effort is converted to hours, multiplied by ConversionToDay in day
            // mode. Merged effort is filed under the existing TaskAssignmentId. Inside one
            // transaction, one DemandItems row is inserted per assignment, its identity ID is
            // captured through OUTPUT into #tmpDemandItems, and the daily rows are written under
            // that ID. Newer snapshots get higher IDs, and the MAX(ID) lookups in the calculation
            // and lock segments depend on that.
            _sqlStatements.Add(SaveAssignmentDailyDistributionQuery);
        }

        /// <summary>
        /// Query saves daily distribution for hidden logic
        /// </summary>
        private void SaveHiddenAssignmentDailyDistribution()
        {
            // Writes the same kind of snapshot for dependency-changed assignments that no merge
            // covers. These have no staged item row, so hours use the stored TaskAssignment
            // ConversionToDay. Unlike the visible writer, it keeps zero-effort days. Its temp
            // tables and table variable have their own names, because creating #tmpDemandItems a
            // second time in the same batch would fail.
            _sqlStatements.Add(SaveHiddenAssignmentDailyDistributionQuery);
        }

        /// <summary>
        /// Saves resource demand data into database
        /// </summary>
        private IEnumerable<DemandChange> SaveTaskAssignment()
        {
            // Starts empty and is replaced by the map built from the first result set. An empty
            // map means no clone pairs came back.
            var clonedAssignment = new Dictionary<Guid, IEnumerable<Guid>>();

            // prepare query
            PrepareGeneralQuery();
            // The pre-save calculation rewrites staged effort, dates and Duration, so it must
            // precede every segment that copies staged values into TaskAssignment. It must also
            // follow the general segment, because it reads @MergeAssignment and @PNDUnit. Duration
            // is the number of WorkingDays dates in the planned range minus the resource's
            // non-working days; Monday to Friday with one day off gives 4.
            PrepareCalculateBeforeSaveQuery();
            // Comes before any TaskAssignment write, so it compares staged values with the plan as
            // it stood before this batch.
            PrepareNoPlannedChangeAssignment();
            // Must precede UpdateAssignment and MergeAssignment, whose CT_Time and status logic
            // read @AssignmentCompletedChanged. It compares staged completion with the stored
            // TaskStatus, and UpdateAssignment would erase that difference. Tasks.Completed is
            // also changed at this point in the batch.
            PrepareCompletedChanged();
            // Precedes the assignment writes, so any Item_Locked it sets is the value
            // UpdateAssignment stores in TaskAssignment.Locked.
            LockAssignment();
                       
            // Writes staged 'U' rows to their existing assignments. Status fields change only for
            // assignments found in @AssignmentCompletedChanged.
            UpdateAssignment();
            // Skips assignments present in @MergeAssignment. Those are handled by MergeAssignment,
            // which writes the merged plan instead of the dependency plan.
            UpdateHiddenAssignment();
            // Runs after the plain update. Each existing assignment matched by a merge then
            // carries the values of the new staged item, which the pre-save calculation has
            // already combined.
            MergeAssignment();
          
            // @NewAssignment excludes every staged insert already placed in @MergeAssignment, so
            // each staged clone is either merged or inserted, never both.
            InsertAssignment();
            // Work defaults and qualifications are both copied by source id through
            // @NewAssignment.
            InsertAssignmentWorkDefaults();
            InsertQualifications();
            // Soft deletes run before the snapshot writers. Those writers keep only live
            // assignments, so a deleted assignment gets no new DemandItems row.
            DeleteAssignment();
          
            // The visible set filters on live TaskAssignment rows, so snapshots are written after
            // all inserts, merges and deletes.
            SaveAssignmentDailyDistribution();
            // Follows the visible snapshots in the same batch; separate temp table names let both
            // writers create their tables.
            SaveHiddenAssignmentDailyDistribution();

            // The task rollup reads TaskAssignment, so it must follow every assignment insert,
            // update, merge and delete.
            UpdateTask();
            // Applies dependency dates only to tasks that the rollup did not already derive from
            // user updates or merges.
            UpdateHiddenTask();
                                          
            // The clone SELECT is appended before the updated-ids SELECT, and the reader consumes
            // the result sets in that same order.
            GetClonedAssignment();
            // Last segment; the second Read call in SaveTaskAssignment expects its EntityId
            // column.
            GetUpdatedAssignment();

            // excute query
            IList<DemandChange> changedAssignment;
            // All segments are joined with newlines and sent as one command. T-SQL variables and
            // table variables live only for a batch, so the segments cannot run as separate
            // commands. The joined text passes through ParseQueryForTempDb before it is sent. Only
            // @ResourceId is supplied from code; every other value is declared inside the batch.
            using (var connection = _connectionProvider.GetConnection())
            using (var reader = connection.QueryMultiple(
                string.Join(Environment.NewLine, _sqlStatements)
                    .ParseQueryForTempDb(_executionContext.ResourceId, AlbezoEntity.TaskAssignment, true),
                new { ResourceId = _executionContext.ResourceId }))
            {
                // Reads the first result set. ToLookup groups the pairs by source, so a source
                // cloned twice becomes one key with two new ids: pairs (S, A) and (S, B) give S
                // mapped to A and B. This also keeps ToDictionary from seeing a repeated key.
                clonedAssignment = reader
                    .Read<dynamic>()
                    .Select(x => new
                    {
                        SourceAssignmentId = (Guid)x.SourceAssignmentId,
                        AssignmentId = (Guid)x.AssignmentId
                    })
                    .ToLookup(x => x.SourceAssignmentId, x => x.AssignmentId)
                    .ToDictionary(x => x.Key, x => x.Select(y => y));

                // Reads the second result set. ToList forces the rows to be read before the reader
                // and connection are disposed at the end of the using block.
                changedAssignment = reader
                    .Read<dynamic>()
                    .Select(x => new DemandChange(ChangeType.Modified, x.EntityId))
                    .ToList();
            }
            // The repository is called only when at least one clone pair came back.
            if (clonedAssignment.Any())
            {
                // Runs after the batch has completed and the connection is disposed, so the new
                // TaskAssignment rows already exist when configurable fields are copied from each
                // source id to its new ids.
                _configurableFieldsRepository.Clone(clonedAssignment, _executionContext.ResourceId);
            }
            // Holds only existing assignments that were updated, merged into or
            // dependency-changed. New clones reach the repository but are not in this list.
            return changedAssignment;
        }

        /// <summary>
        /// Updates assignment
        /// </summary>
        private void UpdateAssignment()
        {
            // Adds the main update for staged 'U' rows. Planned fields always come from the staged
            // item, with hours multiplied by ConversionToDay in day mode. A completion writes a
            // TaskStatusHistory row first and sets 'C', 100, Statused, StatusDate now and 0
            // remaining. ActualStart and ActualFinish become the first and last Time entry dates
            // for that task and resource, or today when there are none. Without a completion
            // change, an assignment below 100 percent and not statused has its remaining hours and
            // forecast dates follow the new plan; otherwise they are kept.
            _sqlStatements.Add(UpdateAssignmentQuery);
        }

        /// <summary>
        /// Updates assignment for dependency hidden
        /// </summary>
        private void UpdateHiddenAssignment()
        {
            // Adds the write of dependency-recalculated plans to changed, live assignments not
            // covered by a merge. PlannedEffort is converted with the stored ConversionToDay, for
            // example 3 days at 8 gives 24 hours. Remaining hours and forecast dates follow only
            // while the assignment is below 100 percent and not statused. WorkingDays takes the
            // dependency Duration, and status fields are left as they are.
            _sqlStatements.Add(UpdateHiddenAssignmentQuery);
        }

        /// <summary>
        /// Updates hidden tasks
        /// </summary>
        private void UpdateHiddenTask()
        {
            // Adds the copy of dependency start, finish and Duration onto live tasks flagged
            // Changed. It skips tasks that have staged assignment updates or merges, because
            // UpdateTask sets those tasks' dates from their assignments.
            _sqlStatements.Add(UpdateHiddenTaskQuery);
        }

        /// <summary>
        /// Updates tasks
        /// </summary>
        private void UpdateTask()
        {
            // Adds the task rollup for tasks touched by staged updates, by merges whose task is
            // not dependency-changed, and by new clones. Each task takes the earliest start,
            // latest finish and summed hours, days and FTE of its live assignments that have a
            // non-empty resource. Example: assignments spanning days 1 to 5 with 16 hours and days
            // 3 to 9 with 24 hours give days 1 to 9 and 40 hours. With no such assignment the
            // aggregates are NULL and ISNULL keeps the task's own values. Open tasks keep their
            // hours, days and FTE.
            _sqlStatements.Add(UpdateTaskQuery);
        }

        #endregion
    }
}
