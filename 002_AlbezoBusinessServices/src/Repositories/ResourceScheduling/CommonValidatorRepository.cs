/*
 * Reads and prepares one resource's resource-scheduling worksheet rows held in
 * [~ResourceDemandItems] and related tilde-prefixed tables, sending raw SQL through Dapper. Get
 * returns the inserted and updated rows with an IsNew flag. GetEntitiesFields returns the same
 * rows with dates, effort, an effort cap, working days and whether the source record is gone, and
 * GetPndUnit returns the worksheet's hours-or-days unit. Precalculate is the only writer: it sends
 * the variable declarations, the effort recalculation and the deletion marking as one batch, and
 * it rewrites SystemAction, Duration and planned values, so calling it first changes what
 * GetEntitiesFields returns. Every method rejects an empty ResourceId and opens its own connection
 * inside a suppressed transaction scope.
 */
namespace Albezo.BusinessServices.Repositories.ResourceScheduling
{
	using System;
	using System.Collections.Generic;
	using System.Data;
	using System.Linq;
	using System.Transactions;
	using Albezo.BusinessServices.ResourceScheduling;
	using Albezo.CommonServices.Extensions;
	using Albezo.CommonServices.Framework;
	using Dapper;
	using Albezo.WebApi.Models.ResourceScheduling;

	/// <summary>
	/// Represents a repository which validates the resource schedule items.
	/// </summary>
	public class CommonValidatorRepository : ICommonValidatorRepository
	{
        private const string DeclareVariablesQuery =
            @"
DECLARE @DeleteOrLock CHAR(20) = '{0}';
DECLARE @ZeroOut CHAR(20) = '{1}';
DECLARE @ResourceId UNIQUEIDENTIFIER = '{2}';
DECLARE @SourcereAssignDeleteOption CHAR(20);
DECLARE @Delete CHAR(1) = 'D';
DECLARE @Insert CHAR(1) = 'I';
DECLARE @Update CHAR(1) = 'U';
DECLARE @Calendar CHAR(3)= 'CAL';
DECLARE @Engagement CHAR(3)= 'ENG';
DECLARE @OpportunityService CHAR(3) = 'OPP';
DECLARE @Assignment CHAR(3)= 'PRJ';
DECLARE @ProjectTeam CHAR(3)= 'PRT';
DECLARE @RequestDemand CHAR(3)= 'REQ';
DECLARE @NullId UNIQUEIDENTIFIER = '00000000-0000-0000-0000-000000000000';
DECLARE @FLOOR INT= 100000;
DECLARE @CurrentDate DATE = dbo.F_DropTime(GETDATE());
DECLARE @PNDUnit CHAR(1)= 'H';
DECLARE @TimeControl VARCHAR(1) =
(
    SELECT Code
    FROM TimeControl WITH (NOLOCK)
    WHERE Selected = 0x01
);
DECLARE @DeleteDemands TABLE (DemandId UNIQUEIDENTIFIER,
	   EntityId UNIQUEIDENTIFIER,
	   TaskId UNIQUEIDENTIFIER,
	   ResourceId UNIQUEIDENTIFIER,
	   ResourceRequestId UNIQUEIDENTIFIER,
	   DemanType VARCHAR(3),
	   CanDelete BIT);
";

        /// <summary>
        /// Lists the rows the user inserted ('I') or updated ('U'); rows with any other UserAction
        /// are left out. IsNew is 1 only for inserts. Unlike GetFieldsQuery, it has no SystemAction
        /// filter, so rows that HandleDeletionQuery marked 'D' still appear here.
        /// </summary>
        private const string GetLockQuery =
            @"SELECT ID Id,
       Item_Name_Id EntityId,
       EntityType,
       CASE
           WHEN UserAction = 'I'
           THEN CAST(1 AS BIT)
           ELSE CAST(0 AS BIT)
       END IsNew
FROM [~ResourceDemandItems] WITH (NOLOCK)
WHERE UserAction IN ('I', 'U');";

        /// <summary>
        /// Returns inserted and updated rows not marked 'D', with the values to validate.
        /// CTE_Resource pairs each resource with a conversion factor and an effort cap. The factor
        /// is 1 when the unit is 'H' or ConversionToDay is 0. The derived table offers 9999.999 for
        /// REQ and 99999.999 for any type. In days mode the cap is divided by the factor and cut to
        /// three decimals: 99999.999 / 8 = 12499.999875 becomes 12499.999. Updated rows return as
        /// stored, with SourceDeleted 0. Inserted PRJ rows add the planned hours or days of live
        /// TaskAssignment rows for the same resource and task (10 + 6 = 16). SourceDeleted is 1
        /// when no live source matches OriginalItem_Name_Id.
        /// </summary>
        private const string GetFieldsQuery =
                    @"DECLARE @Delete CHAR(1) = 'D';
DECLARE @Insert CHAR(1) = 'I';
DECLARE @Update CHAR(1) = 'U';
DECLARE @PNDUnit CHAR(1);
SELECT @PNDUnit = PNDUnit 
FROM [~RSWSettings] WITH (NOLOCK);

WITH CTE_Resource (ResourceId, ConversionToDay, EntityType, MaxEffort) AS (
    SELECT DISTINCT i.Resource_Name_Id, 
	   CASE WHEN i.ConversionToDay = 0 OR @PNDUnit = 'H'
		   THEN 1
		   ELSE i.ConversionToDay
	   END,
	   ISNULL(mv.EntityType, i.EntityType),
	   CASE WHEN i.ConversionToDay = 0 OR @PNDUnit = 'H'
		   THEN mv.MaxHours
		   ELSE FLOOR((mv.MaxHours/i.ConversionToDay)*1000)/1000
	   END
    FROM [~ResourceDemandItems] i WITH (NOLOCK)
    INNER JOIN (SELECT 'REQ' EntityType, 9999.999 MaxHours
			 UNION
			 SELECT NULL EntityType, 99999.999 MaxHours) mv ON i.EntityType = ISNULL(mv.EntityType, i.EntityType)
    WHERE i.UserAction IN (@Insert, @Update) AND i.SystemAction <> @Delete
)
SELECT di.ID Id,
    di.Item_Name_Id EntityId,
    di.EntityType,
    di.Item_PlannedStart PlannedStart,
    di.Item_PlannedFinish PlannedFinish,
    di.Item_PlannedHours PlannedHours,
    ct.MaxEffort,
    di.Duration WorkingDays,
    CAST(0 AS BIT) AS SourceDeleted
FROM CTE_Resource ct
INNER JOIN [~ResourceDemandItems] di WITH (NOLOCK) ON ct.ResourceId = di.Resource_Name_Id
WHERE di.UserAction = @Update AND di.SystemAction <> @Delete
UNION ALL
SELECT di.ID Id,
    di.Item_Name_Id EntityId,
    di.EntityType,
    di.Item_PlannedStart PlannedStart,
    di.Item_PlannedFinish PlannedFinish,
    di.Item_PlannedHours + ISNULL(ph.PlannedHours, 0) PlannedHours,
    ct.MaxEffort,
    di.Duration WorkingDays,
    CAST(ISNULL(t.RecordExists, 1) AS BIT) AS SourceDeleted
FROM CTE_Resource ct
INNER JOIN [~ResourceDemandItems] di WITH (NOLOCK) ON ct.ResourceId = di.Resource_Name_Id
OUTER APPLY (
    SELECT TOP 1 0 AS RecordExists FROM OpportunityServices os WITH (NOLOCK) WHERE di.EntityType = 'OPP' AND di.OriginalItem_Name_Id = os.ServicesId
    UNION ALL
    SELECT TOP 1 0 AS RecordExists FROM ResourceAvailability ra WITH (NOLOCK) WHERE di.EntityType = 'CAL' AND di.OriginalItem_Name_Id = ra.AvailabilityId
    UNION ALL
    SELECT TOP 1 0 AS RecordExists FROM ProjectedResources pr WITH (NOLOCK) WHERE di.EntityType = 'ENG' AND di.OriginalItem_Name_Id = pr.ProjectedResourceId
    UNION ALL
    SELECT TOP 1 0 AS RecordExists FROM ProjectTeam pt WITH (NOLOCK) WHERE di.EntityType = 'PRT' AND di.OriginalItem_Name_Id = pt.ProjectTeamId AND pt.Deleted = 0x00
    UNION ALL
    SELECT TOP 1 0 AS RecordExists FROM RequestDemand rd WITH (NOLOCK) WHERE di.EntityType = 'REQ' AND di.OriginalItem_Name_Id = rd.RequestDemandId
    UNION ALL
    SELECT TOP 1 0 AS RecordExists FROM TaskAssignment ta WITH (NOLOCK) WHERE di.EntityType = 'PRJ' AND di.OriginalItem_Name_Id = ta.TaskAssignmentId AND ta.Deleted = 0x00
) t
OUTER APPLY (
    SELECT CASE WHEN @PNDUnit = 'H'
			 THEN ta.PlannedHours
			 ELSE ta.PlannedDays
		 END PlannedHours 
    FROM TaskAssignment ta WITH (NOLOCK) WHERE di.EntityType = 'PRJ' AND di.Resource_Name_Id = ta.ResourceId AND di.TaskId = ta.TaskId AND ta.Deleted = 0x00
) ph
WHERE di.UserAction = @Insert AND di.SystemAction <> @Delete;";

        /// <summary>
        /// Single-column read of the worksheet unit; GetPndUnit keeps only the first row's value.
        /// </summary>
        private const string GetPndUnitQuery =
@"SELECT PNDUnit 
FROM [~RSWSettings] WITH (NOLOCK);";

        private const string HandleDeletionQuery =
                    @"
UPDATE [~ResourceDemandItems]
SET SystemAction = ''
WHERE SystemAction <> '';

WITH CTE(Cookie) AS (
    SELECT CAST(XMLStr AS XML)
    FROM Cookies WITH (NOLOCK)
    WHERE ObjId = 'ResourceSchedulingWorksheetSettings'
	   AND Rid = @ResourceId
)
SELECT @SourcereAssignDeleteOption = c.Cookie.value('(/root/@sourcereassignoption)[1]', 'VARCHAR(20)')
FROM CTE c;
SET @SourcereAssignDeleteOption = ISNULL(@SourcereAssignDeleteOption, @ZeroOut);

IF @SourcereAssignDeleteOption <> @DeleteOrLock
BEGIN
    RETURN;
END;

INSERT INTO @DeleteDemands(DemandId, EntityId, TaskId, ResourceId, ResourceRequestId, DemanType, CanDelete)
SELECT rdi.Item_Name_Id, rdi.Entity_Name_Id, rdi.TaskId, rdi.Resource_Name_Id, rdi.Item_ResourceRequestNumber_Id, rdi.EntityType, 0x01
FROM [~ResourceDemandItems] rdi 
WHERE rdi.UserAction = @Update
AND rdi.Item_PlannedHours = 0
AND EXISTS(SELECT TOP 1 1 FROM OpportunityServices os WITH (NOLOCK) WHERE rdi.EntityType = @OpportunityService AND rdi.Item_Name_Id = os.ServicesId 
				AND (os.EstimatedTime > 0 OR (os.EstimatedTime = 0 
							 AND EXISTS(SELECT TOP 1 1 FROM [~ResourceDemandItems] t WITH (NOLOCK)
										WHERE t.OriginalItem_Name_Id = os.ServicesId)))
           UNION
           SELECT TOP 1 1 FROM ProjectedResources pr WITH (NOLOCK) WHERE rdi.EntityType = @Engagement AND rdi.Item_Name_Id = pr.ProjectedResourceId 
				AND (pr.EstimatedHours > 0 OR (pr.EstimatedHours = 0 
								  AND EXISTS(SELECT TOP 1 1 FROM [~ResourceDemandItems] t WITH (NOLOCK)
										 WHERE t.OriginalItem_Name_Id = pr.ProjectedResourceId)))
           UNION
           SELECT TOP 1 1 FROM ProjectTeam pt WITH (NOLOCK) WHERE rdi.EntityType = @ProjectTeam AND rdi.Item_Name_Id = pt.ProjectTeamId 
				AND (pt.DemandHours > 0 OR (pt.DemandHours = 0 
								   AND EXISTS(SELECT TOP 1 1 FROM [~ResourceDemandItems] t WITH (NOLOCK)
										  WHERE t.OriginalItem_Name_Id = pt.ProjectTeamId)))
           UNION
           SELECT TOP 1 1 FROM RequestDemand rd WITH (NOLOCK) WHERE rdi.EntityType = @RequestDemand AND rdi.Item_Name_Id = rd.RequestDemandId 
				AND (rd.Effort > 0 OR (rd.Effort = 0 
								  AND EXISTS(SELECT TOP 1 1 FROM [~ResourceDemandItems] t WITH (NOLOCK)
										 WHERE t.OriginalItem_Name_Id = rd.RequestDemandId)))
           UNION
           SELECT TOP 1 1 FROM TaskAssignment ta WITH (NOLOCK) WHERE rdi.EntityType = @Assignment AND rdi.Item_Name_Id = ta.TaskAssignmentId 
				AND (ta.PlannedHours > 0 OR (ta.PlannedHours = 0 
									AND EXISTS(SELECT TOP 1 1 FROM [~ResourceDemandItems] t WITH (NOLOCK)
										   WHERE t.OriginalItem_Name_Id = ta.TaskAssignmentId)))
    );

-- opportunity - locked opportunity
UPDATE  @DeleteDemands
    SET CanDelete = 0x00
FROM	   @DeleteDemands d 
WHERE   d.DemanType = @OpportunityService
    AND EXISTS(SELECT TOP 1 1 FROM Opportunity o WITH (NOLOCK) WHERE d.EntityId = o.OpportunityId AND o.Deleted = 0x00 AND o.LockBudget = 0x01);
IF (SELECT Accessible FROM dbo.FT_FindResourceFeature(@ResourceId, 'MPP')) = 0x00 
BEGIN
    -- opportunity - past fiscal periods 
    UPDATE  @DeleteDemands
	   SET CanDelete = 0x00
    FROM	  @DeleteDemands d 
    WHERE	  d.DemanType = @OpportunityService
	   AND d.CanDelete = 0x01
	   AND EXISTS(SELECT TOP 1 1 FROM OpportunitySrvFiscalPeriods os WITH (NOLOCK)  
			        INNER JOIN FiscalPeriod fp WITH (NOLOCK) ON fp.FiscalPeriodId = os.FiscalPeriodId
			        WHERE d.DemandId = os.OpportunityServiceId
				        AND fp.Deleted = 0x00
				        AND fp.EndDate < @CurrentDate);
END;
-- resource request
UPDATE  @DeleteDemands
    SET CanDelete = 0x00
FROM	   @DeleteDemands d 
WHERE   d.DemanType IN (@Assignment, @Engagement, @ProjectTeam)
    AND d.CanDelete = 0x01
    AND d.ResourceRequestId <> @NullId;
-- task assignment
UPDATE  @DeleteDemands
    SET CanDelete = 0x00
FROM	   @DeleteDemands d 
WHERE   d.DemanType = @Assignment
    AND d.CanDelete = 0x01
    AND EXISTS(SELECT TOP 1 1 FROM TaskAssignment ta WITH (NOLOCK) 
			    WHERE d.DemandId = ta.TaskAssignmentId AND ISNULL(ta.MSP_AssignmentUniqueId,0) <> 0 AND ta.Deleted = 0x00);
UPDATE  @DeleteDemands
    SET CanDelete = 0x00
FROM	   @DeleteDemands d 
WHERE   d.DemanType = @Assignment
    AND d.CanDelete = 0x01
    AND EXISTS(SELECT TOP 1 1 FROM TaskAssignment ta WITH (NOLOCK) 
			    INNER JOIN SubProject sp WITH (NOLOCK) ON ta.ProjectId = sp.SubProjectId 
			    WHERE sp.TaskAssignmentId = d.DemandId AND ta.Deleted = 0x00);
UPDATE  @DeleteDemands
    SET CanDelete = 0x00
FROM	   @DeleteDemands d 
WHERE   d.DemanType = @Assignment
    AND d.CanDelete = 0x01
    AND EXISTS(SELECT TOP 1 1 FROM TaskAssignment ta WITH (NOLOCK) 
			    INNER JOIN ProjectFiscalOffice pfo WITH (NOLOCK) ON ta.ProjectId = pfo.ProjectId 
			    INNER JOIN FiscalPeriod fp WITH (NOLOCK) ON fp.BillingOfficeId = fp.BillingOfficeId AND fp.Deleted = 0x00
			    WHERE ta.TaskAssignmentId = d.DemandId AND ta.Deleted = 0x00 AND ta.PlannedHours > 0 AND fp.EndDate < @CurrentDate AND ta.PlannedFinish <= fp.EndDate);
UPDATE  @DeleteDemands
    SET CanDelete = 0x00
FROM	   @DeleteDemands d 
WHERE   d.DemanType = @Assignment
    AND d.CanDelete = 0x01
    AND EXISTS(SELECT TOP 1 1 FROM Expense e WITH (NOLOCK) 
			    WHERE d.TaskId = e.AssociatedTaskId AND d.ResourceId = e.ResourceId);
UPDATE  @DeleteDemands
    SET CanDelete = 0x00
FROM	   @DeleteDemands d 
WHERE   d.DemanType = @Assignment
    AND d.CanDelete = 0x01
    AND EXISTS(SELECT TOP 1 1 FROM Time t WITH (NOLOCK) 
			    WHERE d.TaskId = t.TaskId AND d.ResourceId = t.ResourceId);
UPDATE [~ResourceDemandItems]
    SET SystemAction = @Delete
FROM [~ResourceDemandItems] rdi 
INNER JOIN @DeleteDemands d 
    ON rdi.Item_Name_Id = d.DemandId
    AND d.CanDelete = 0x01;
";

        private const string PrecalculateQuery =
                    @"
WITH CTE_Resources(ResourceId)
     AS (SELECT DISTINCT
                Resource_Name_Id
         FROM [~ResourceDemandItems]
         WHERE UserAction = @Insert)
     UPDATE [~ResourceDemandItems]
       SET
           ConversionToday = ft.ConversionToDay
     FROM CTE_Resources r
          INNER JOIN dbo.FT_GetConversionToDay() ft ON ft.EntityId = r.ResourceId
     WHERE UserAction = @Insert;

BEGIN  ---recalculate past fiscal periods/effort distribution 

    DECLARE @TaskAssignment TABLE
    (ProjectId        UNIQUEIDENTIFIER,
     TaskId           UNIQUEIDENTIFIER,
     ResourceId       UNIQUEIDENTIFIER,
     TaskAssignmentId UNIQUEIDENTIFIER,
     PlannedStart     DATE,
     PlannedFinish    DATE,
     PlannedEffort    NUMERIC(12, 5),
     LoadingMethod    TINYINT,
     CurrentFPDate    DATE,
     ConversionToDay  NUMERIC(5, 3),
     WorkingDays      INT DEFAULT 0,
     LastDate         DATE,
     LastDateValue    NUMERIC(12, 5) DEFAULT 0,
     RegularDateValue NUMERIC(12, 5) DEFAULT 0,
     Visible          BIT DEFAULT 0x0
     PRIMARY KEY(TaskAssignmentId)
    );
    DECLARE @Resources TABLE
    (ResourceId UNIQUEIDENTIFIER,
     StartDate  DATETIME,
     EndDate    DATETIME,
     PRIMARY KEY(ResourceId)
    );
    DECLARE @NonWorkingDays TABLE
    (ResourceId     UNIQUEIDENTIFIER,
     NonWorkingDate DATETIME
    );
    DECLARE @TaskAssignmnetTimeData TABLE
    (TaskAssignmentId UNIQUEIDENTIFIER,
     TimeDate         DATE,
     ActualHours      NUMERIC(12, 5) DEFAULT 0
    );
    SELECT @PNDUnit = PNDUnit
    FROM [~RSWSettings] WITH (NOLOCK);
    INSERT INTO @TaskAssignment
    (ProjectId,
     TaskId,
     ResourceId,
     TaskAssignmentId,
     PlannedStart,
     PlannedFinish,
     PlannedEffort,
     LoadingMethod,
     ConversionToDay
    )
           SELECT ta.ProjectId,
                  rda.TaskId,
                  rda.ResourceId,
                  rda.AssignmentId,
                  rda.PlannedStart,
                  rda.PlannedFinish,
                  CASE
                      WHEN ta.LoadingMethod = 0
                      THEN ta.PlannedHours*(CASE
                                                WHEN @PNDUnit = 'H'
                                                     OR ta.ConversionToDay = 0
                                                THEN 1
                                                ELSE ta.ConversionToDay
                                            END)
                      ELSE rda.PlannedEffort
                  END,
                  ta.LoadingMethod,
                  CASE
                      WHEN @PNDUnit = 'H'
                           OR ta.ConversionToDay = 0
                      THEN 1
                      ELSE ta.ConversionToDay
                  END
           FROM [~RSWDependencyAssignments] rda WITH (NOLOCK)
                INNER JOIN TaskAssignment ta WITH (NOLOCK) ON ta.TaskAssignmentId = rda.AssignmentId
                INNER JOIN WorkgroupMember wm WITH (NOLOCK) ON ta.ResourceId = wm.ResourceId
                                                               AND wm.Historical = 0
           WHERE rda.Changed = 0x1;
    INSERT INTO @TaskAssignment
    (ProjectId,
     TaskId,
     ResourceId,
     TaskAssignmentId,
     PlannedStart,
     PlannedFinish,
     PlannedEffort,
     LoadingMethod,
     ConversionToDay,
     Visible
    )
           SELECT rdi.Entity_Name_Id,
                  rdi.TaskId,
                  rdi.Resource_Name_Id,
                  rdi.Item_Name_Id,
                  rdi.Item_PlannedStart,
                  rdi.Item_PlannedFinish,
                  rdi.Item_PlannedHours,
                  rdi.Item_LoadingMethodId,
                  CASE
                      WHEN @PNDUnit = 'H'
                           OR rdi.ConversionToDay = 0
                      THEN 1
                      ELSE rdi.ConversionToDay
                  END,
                  0x1
           FROM [~ResourceDemandItems] rdi WITH (NOLOCK)
           WHERE rdi.EntityType = @Assignment
                 AND rdi.UserAction = @Update
                 AND rdi.Item_LoadingMethodId IN (0,1,2);

       	
    -- set current fisal period date
    UPDATE @TaskAssignment
      SET
          CurrentFPDate = fp.StartDate
    FROM @TaskAssignment ta
         INNER JOIN ProjectFiscalOffice po WITH (NOLOCK) ON ta.ProjectId = po.ProjectId
                                                            AND ta.LoadingMethod IN(0, 1, 2)
         INNER JOIN FiscalPeriod fp WITH (NOLOCK) ON po.FPBillingOfficeId = fp.BillingOfficeId
                                                     AND fp.Deleted = 0x0
                                                     AND @CurrentDate BETWEEN fp.StartDate AND fp.EndDate;
    IF EXISTS
    (
        SELECT TOP 1 1
        FROM @TaskAssignment
        WHERE CurrentFPDate IS NOT NULL
    )
        BEGIN
            IF @TIMECONTROL = 'A'
                INSERT INTO @TaskAssignmnetTimeData
                (TaskAssignmentId,
                 TimeDate,
                 ActualHours
                )
                       SELECT ta.TaskAssignmentId,
                              t.TimeDate,
                              SUM(t.RegularHours + t.OverTimeHours) / ta.ConversionToDay
                       FROM TIME t WITH (NOLOCK)
                            INNER JOIN @TaskAssignment ta ON ta.ResourceId = t.ResourceId
                                                             AND ta.TaskId = t.TaskId
                                                             AND t.TimeDate < ta.CurrentFPDate
                                                             AND t.ApprovalStatus = 'A'
                       WHERE ta.CurrentFPDate IS NOT NULL
                       GROUP BY ta.TaskAssignmentId,
                                ta.ConversionToDay,
                                t.TimeDate;
            ELSE
            IF @TIMECONTROL = 'S'
                INSERT INTO @TaskAssignmnetTimeData
                (TaskAssignmentId,
                 TimeDate,
                 ActualHours
                )
                       SELECT ta.TaskAssignmentId,
                              t.TimeDate,
                              SUM(t.RegularHours + t.OverTimeHours) / ta.ConversionToDay
                       FROM TIME t WITH (NOLOCK)
                            INNER JOIN @TaskAssignment ta ON ta.ResourceId = t.ResourceId
                                                             AND ta.TaskId = t.TaskId
                                                             AND t.TimeDate < ta.CurrentFPDate
                                                             AND t.SubmittedForApproval = 0x1
                       WHERE ta.CurrentFPDate IS NOT NULL
                       GROUP BY ta.TaskAssignmentId,
                                ta.ConversionToDay,
                                t.TimeDate;
            ELSE
            INSERT INTO @TaskAssignmnetTimeData
            (TaskAssignmentId,
             TimeDate,
             ActualHours
            )
                   SELECT ta.TaskAssignmentId,
                          t.TimeDate,
                          SUM(t.RegularHours + t.OverTimeHours) / ta.ConversionToDay
                   FROM TIME t WITH (NOLOCK)
                        INNER JOIN @TaskAssignment ta ON ta.ResourceId = t.ResourceId
                                                         AND ta.TaskId = t.TaskId
                                                         AND t.TimeDate < ta.CurrentFPDate
                   WHERE ta.CurrentFPDate IS NOT NULL
                   GROUP BY ta.TaskAssignmentId,
                            ta.ConversionToDay,
                            t.TimeDate;

				
            --update planned hours - minus actual 
            UPDATE @TaskAssignment
              SET
                  PlannedStart = CASE
                                     WHEN ta.PlannedStart < tt.MinDate
                                     THEN ta.PlannedStart
                                     ELSE tt.MinDate
                                 END,
                  PlannedFinish = CASE
                                      WHEN ta.PlannedFinish > tt.MaxDate
                                      THEN ta.PlannedFinish
                                      ELSE tt.MaxDate
                                  END,
                  PlannedEffort = CASE
                                      WHEN ta.PlannedEffort > ISNULL(tt.SUMActualHours, 0)
                                      THEN ta.PlannedEffort - ISNULL(tt.SUMActualHours, 0)
                                      ELSE 0
                                  END
            FROM @TaskAssignment ta
                 CROSS APPLY
            (
                SELECT MIN(ta1.TimeDate) MinDate,
                       MAX(ta1.TimeDate) MaxDate,
                       SUM(ta1.ActualHours) SUMActualHours
                FROM @TaskAssignmnetTimeData ta1
                WHERE ta1.TaskAssignmentId = ta.TaskAssignmentId
            ) tt
            WHERE ta.CurrentFPDate IS NOT NULL
                  AND ta.Visible = 0x0;
        END; 

    --- populate resource non working days 
    INSERT INTO @Resources
    (ResourceId,
     StartDate,
     EndDate
    )
           SELECT ta.ResourceId,
                  MIN(ta.PlannedStart),
                  MAX(ta.PlannedFinish)
           FROM @TaskAssignment ta
           WHERE ta.PlannedEffort > 0
                 AND ta.Visible = 0x0
           GROUP BY ta.ResourceId;
    INSERT INTO @NonWorkingDays
    (ResourceId,
     NonWorkingDate
    )
           SELECT rnw.ResourceId,
                  rnw.NonWorkingDate
           FROM ResourceNonWorkingDays rnw WITH (NOLOCK)
                INNER JOIN @Resources rr ON rr.ResourceId = rnw.ResourceId
                                            AND rnw.NonWorkingDate BETWEEN rr.StartDate AND rr.EndDate;
	
    --- calculate workings count for each assignment 
    UPDATE @TaskAssignment
      SET
          WorkingDays = tt.WorkingDays,
          LastDate = tt.LastDate
    FROM @TaskAssignment ta
         CROSS APPLY
    (
        SELECT COUNT(wd.WorkingDate) WorkingDays,
               MAX(wd.WorkingDate) LastDate
        FROM WorkingDays wd WITH (NOLOCK)
        WHERE wd.WorkingDate BETWEEN CASE
                                         WHEN ta.PlannedStart >= ISNULL(ta.CurrentFPDate, ta.PlannedStart)
                                         THEN ta.PlannedStart
                                         ELSE ta.CurrentFPDate
                                     END AND ta.PlannedFinish
              AND NOT EXISTS
        (
            SELECT TOP 1 1
            FROM @NonWorkingDays rnwd
            WHERE rnwd.ResourceId = ta.ResourceId
                  AND rnwd.NonWorkingDate = wd.WorkingDate
        )
    ) tt
    WHERE ta.PlannedEffort > 0
          AND ta.Visible = 0x0; 

    -- Calculate demand hours  and last day demand hours for each assignment 
    UPDATE @TaskAssignment
      SET
          RegularDateValue = FLOOR((PlannedEffort / WorkingDays) * @FLOOR) / @FLOOR,
          LastDateValue = PlannedEffort - ((FLOOR((PlannedEffort / WorkingDays) * @FLOOR) / @FLOOR) * WorkingDays)
    WHERE WorkingDays > 0
          AND PlannedEffort > 0
          AND Visible = 0x0;

    DELETE [~ResourceDemandDailyDistribution]
    FROM [~ResourceDemandDailyDistribution] da WITH (NOLOCK)
         INNER JOIN @TaskAssignment ta ON TaskAssignmentId = da.EntityId
                                          AND ta.Visible = 0x0;

    DELETE [~ResourceDemandDailyDistribution]
    FROM [~ResourceDemandDailyDistribution] da WITH (NOLOCK)
         INNER JOIN @TaskAssignment ta ON TaskAssignmentId = da.EntityId
                                          AND ta.Visible = 0x1
                                          AND da.DemandDate < ta.CurrentFPDate;

    INSERT INTO [~ResourceDemandDailyDistribution]
    (EntityId,
     Effort,
     DemandDate
    )
           -- actual in the past fiscal periods
           SELECT ta.TaskAssignmentId,
                  td.ActualHours DemandHours,
                  td.TimeDate WorkingDate
           FROM @TaskAssignmnetTimeData td
                INNER JOIN @TaskAssignment ta ON td.TaskAssignmentId = ta.TaskAssignmentId 
           UNION ALL 
           --- even distribution from task assignment 
           SELECT ta.TaskAssignmentId,
                  CASE
                      WHEN wd.WorkingDate = ta.LastDate
                      THEN(ta.RegularDateValue + ta.LastDateValue)
                      ELSE ta.RegularDateValue
                  END DemandHours,
                  wd.WorkingDate
           FROM
           (
               SELECT ta.TaskAssignmentId,
                      ta.LastDate,
                      ta.RegularDateValue,
                      ta.LastDateValue,
                      ta.ResourceId,
                      CASE
                          WHEN ta.PlannedStart >= ISNULL(ta.CurrentFPDate, ta.PlannedStart)
                          THEN ta.PlannedStart
                          ELSE ta.CurrentFPDate
                      END StartDate,
                      ta.PlannedFinish EndDate
               FROM @TaskAssignment ta
               WHERE ta.PlannedEffort > 0
                     AND ta.WorkingDays > 0
                     AND ta.Visible = 0x0
           ) AS ta
           INNER JOIN WorkingDays wd WITH (NOLOCK) ON wd.WorkingDate BETWEEN ta.StartDate AND ta.EndDate
                                                      AND NOT EXISTS
           (
               SELECT TOP 1 1
               FROM @NonWorkingDays nwd
               WHERE nwd.ResourceId = ta.ResourceId
                     AND nwd.NonWorkingDate = wd.WorkingDate
           ) ORDER BY TaskAssignmentId,
                      WorkingDate;
    UPDATE [~ResourceDemandItems]
      SET
          Item_PlannedStart = CASE
                                  WHEN ISNULL(tt.MinDate, rdi.Item_PlannedStart) < rdi.Item_PlannedStart
                                  THEN tt.MinDate
                                  ELSE rdi.Item_PlannedStart
                              END,
          Item_PlannedFinish = CASE
                                   WHEN ISNULL(tt.MaxDate, rdi.Item_PlannedFinish) > rdi.Item_PlannedFinish
                                   THEN tt.MaxDate
                                   ELSE rdi.Item_PlannedFinish
                               END,
          Item_PlannedHours = ISNULL(tt.TotalEffort, 0)
    FROM [~ResourceDemandItems] rdi WITH (NOLOCK)
         CROSS APPLY
    (
        SELECT MIN(DemandDate) MinDate,
               MAX(DemandDate) MaxDate,
               SUM(Effort) TotalEffort
        FROM @TaskAssignment ta
             LEFT JOIN [~ResourceDemandDailyDistribution] da WITH (NOLOCK) ON ta.TaskAssignmentId = da.EntityId
        WHERE rdi.Item_Name_Id = ta.TaskAssignmentId
              AND ta.Visible = 0x1
    ) tt
    WHERE rdi.EntityType = @Assignment
          AND rdi.UserAction = @Update
          AND rdi.Item_LoadingMethodId IN (0,1,2);
    UPDATE [~RSWDependencyAssignments]
      SET
          PlannedStart = CASE
                             WHEN ISNULL(tt.MinDate, rda.PlannedStart) < rda.PlannedStart
                             THEN tt.MinDate
                             ELSE rda.PlannedStart
                         END,
          PlannedFinish = CASE
                              WHEN ISNULL(tt.MaxDate, rda.PlannedFinish) > rda.PlannedFinish
                              THEN tt.MaxDate
                              ELSE rda.PlannedFinish
                          END,
          PlannedEffort = ISNULL(tt.TotalEffort, 0)
    FROM [~RSWDependencyAssignments] rda WITH (NOLOCK)
         CROSS APPLY
    (
        SELECT MIN(DemandDate) MinDate,
               MAX(DemandDate) MaxDate,
               SUM(Effort) TotalEffort
        FROM @TaskAssignment ta
             LEFT JOIN [~ResourceDemandDailyDistribution] da WITH (NOLOCK) ON ta.TaskAssignmentId = da.EntityId
        WHERE rda.AssignmentId = ta.TaskAssignmentId
              AND ta.Visible = 0x0
    ) tt
    WHERE rda.Changed = 0x1;
END;  -- end  recalculate past fiscal periods/effort distribution 

WITH CTE_WorkingDays(ID,
                     ResourceId,
                     PlannedStart,
                     PlannedFinish)
     AS (SELECT ID,
                ResourceId,
                MIN(PlannedStart),
                MAX(PlannedFinish)
         FROM
         (
             SELECT i.ID,
                    i.Resource_Name_Id ResourceId,
                    i.Item_PlannedStart PlannedStart,
                    i.Item_PlannedFinish PlannedFinish
             FROM [~ResourceDemandItems] i WITH (NOLOCK)
             WHERE i.EntityType NOT IN (@Calendar, @Assignment)
             AND i.UserAction IN (@Insert, @Update) AND i.SystemAction <> @Delete
            
         ) t
         GROUP BY t.ID,
                  t.ResourceId)
     UPDATE [~ResourceDemandItems]
       SET
           Duration = tt.Duration
     FROM [~ResourceDemandItems] di WITH (NOLOCK)
	 INNER JOIN CTE_WorkingDays rdi ON di.ID = rdi.ID
	 CROSS APPLY
	 (
	   SELECT COUNT(1) AS Duration
	   FROM
	   (
             SELECT WorkingDate
             FROM WorkingDays WITH (NOLOCK)
             WHERE WorkingDate BETWEEN rdi.PlannedStart AND rdi.PlannedFinish
             EXCEPT
             SELECT NonWorkingDate
             FROM ResourceNonWorkingDays WITH (NOLOCK)
             WHERE NonWorkingDate BETWEEN rdi.PlannedStart AND rdi.PlannedFinish
                   AND ResourceId = rdi.ResourceId
	   ) t
	 ) tt 
	WHERE di.UserAction IN (@Insert, @Update) AND di.SystemAction <> @Delete
             AND di.EntityType NOT IN (@Calendar, @Assignment);
";

        /// <summary>
        /// Supplies the transaction scope and the connection that every method opens; it is set
        /// once in the constructor and never replaced.
        /// </summary>
        private readonly IConnectionProvider _connectionProvider;
	   /// <summary>
	   /// Initializes a new instance of the <see cref="CommonValidatorRepository"/> class.
	   /// </summary>
	   /// <param name="connectionProvider">The connection provider.</param>		
	   public CommonValidatorRepository(IConnectionProvider connectionProvider)
		  {
			 // The provider is checked with ArgumentIsNotNull before it is stored; the methods
			 // below use the field with no further check.
			 connectionProvider.ArgumentIsNotNull("connectionProvider");
			 _connectionProvider = connectionProvider;
		  }
        /// <summary>
        /// Gets the resource demands.
        /// </summary>
        /// <param name="executionContext">The execution context.</param>
        public IEnumerable<ResourceDemandModel> Get(IExecutionContext executionContext)
        {
            // The context itself is checked before its ResourceId is read, so a null context
            // cannot fail on the property access below.
            executionContext.ArgumentIsNotNull("executionContext");
            // An empty ResourceId is rejected before any scope or connection is opened, because
            // every query is passed through ParseQueryForTempDb with this id.
            if (executionContext.ResourceId == Guid.Empty)
            {
                throw new ArgumentOutOfRangeException("ResourceId");
            }
            // The scope is requested with TransactionScopeOption.Suppress, which in
            // System.Transactions means the code inside runs with no ambient transaction: these
            // reads neither join nor roll back with a caller's TransactionScope.
            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
            {
                // The connection is obtained inside the suppressed scope so that it opens where no
                // ambient transaction exists. Leaving the block disposes the connection first and
                // the scope after it.
                using (var connection = _connectionProvider.GetConnection())
                {
                   // ToList runs the projection while the connection is still open. Enum.Parse
                   // throws if an EntityType code is not a DemandType name, so a bad code fails
                   // inside this method rather than later when the caller enumerates. IsNew
                   // arrives as a SQL BIT and is cast to bool.
                   return connection.Query(GetLockQuery.ParseQueryForTempDb(executionContext.ResourceId))
                       .Select(x => new ResourceDemandModel
                       {
                           Id = x.Id,
                           EntityId = x.EntityId,
                           Attributes =
                           {
                               {"EntityType", Enum.Parse(typeof(DemandType), x.EntityType)},
                               {"IsNew", (bool)x.IsNew}
                           }
                       }).ToList();
                }
            }
        }
        /// <summary>
        /// Gets the resource demands with their validated fields.
        /// </summary>
        /// <param name="executionContext">The execution context.</param>
        public IEnumerable<ResourceDemandModel> GetEntitiesFields(IExecutionContext executionContext)
        {
            executionContext.ArgumentIsNotNull("executionContext");
            // The same empty-id rule as Get; an empty id would also give the queries no resource
            // to filter the staging data by.
            if (executionContext.ResourceId == Guid.Empty)
            {
                throw new ArgumentOutOfRangeException("ResourceId");
            }
            // Read-only like Get, so suppressing the ambient transaction only keeps this read out
            // of any caller's transaction.
            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
            {
                using (var connection = _connectionProvider.GetConnection())
                {
                    // Each attribute is an explicit cast of a Dapper dynamic value: NUMERIC
                    // columns arrive as decimal, and BIT arrives as bool. A NULL column comes back
                    // as null, and the cast to decimal, DateTime, int or bool then throws.
                    // WorkingDays reads Duration, which PrecalculateQuery fills for non-CAL,
                    // non-PRJ items, so its value depends on whether Precalculate ran first.
                    // EntityType goes through the same Enum.Parse as in Get.
                    return connection.Query(GetFieldsQuery.ParseQueryForTempDb(executionContext.ResourceId))
                        .Select(x => new ResourceDemandModel
                        {
                            Id = x.Id,
                            EntityId = x.EntityId,
                            Attributes =
                            {
                                {"EntityType", Enum.Parse(typeof(DemandType), x.EntityType)},
                                {"PlannedHours", (decimal)x.PlannedHours},
                                {"PlannedStart", (DateTime)x.PlannedStart},
                                {"PlannedFinish", (DateTime)x.PlannedFinish},
                                {"MaxEffort", (decimal)x.MaxEffort},
                                {"WorkingDays", (int)x.WorkingDays},
                                {"SourceDeleted", (bool)x.SourceDeleted}
                            }
                        }).ToList();
                }
            }
        }
        /// <summary>
        /// Gets the PND unit.
        /// </summary>
        /// <param name="executionContext">The execution context.</param>
        public string GetPndUnit(IExecutionContext executionContext)
        {
            executionContext.ArgumentIsNotNull("executionContext");
            // The ResourceId is not used by the settings query itself, but it is still required,
            // like in the other methods, because it is passed to ParseQueryForTempDb.
            if (executionContext.ResourceId == Guid.Empty)
            {
                throw new ArgumentOutOfRangeException("ResourceId");
            }
            // A scope and connection of its own for a single-value read; nothing is shared with
            // the calls to Get or Precalculate.
            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
            {
                using (var connection = _connectionProvider.GetConnection())
                {
                    // FirstOrDefault returns null when the settings table has no rows, and the
                    // string cast accepts that null, so callers must handle it. In the SQL of this
                    // class, 'H' makes the conversion factor 1, and any other value switches
                    // effort to days.
                    return connection.Query(GetPndUnitQuery.ParseQueryForTempDb(executionContext.ResourceId)).Select(x => (string)x.PNDUnit).FirstOrDefault();
                }
            }
        }
        /// <summary>
        /// Precalculates the resource demand items and handles the source reassign deletion.
        /// </summary>
        /// <param name="executionContext">The execution context.</param>
        public void Precalculate(IExecutionContext executionContext)
        {
            executionContext.ArgumentIsNotNull("executionContext");
            // Guarded before the batch is built, because the id is formatted into the @ResourceId
            // literal, and an empty id would make the cookie lookup find nothing.
            if (executionContext.ResourceId == Guid.Empty)
            {
                throw new ArgumentOutOfRangeException("ResourceId");
            }
            // Suppress here means the batch's updates, deletes and inserts commit on their own
            // connection even if a caller's ambient transaction later rolls back.
            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
            {
                using (var connection = _connectionProvider.GetConnection())
                {
                    // Builds one batch, joined by newlines, in a fixed order: the formatted
                    // declarations, then PrecalculateQuery, then HandleDeletionQuery. The
                    // declarations must come first so the later parts see their variables, and the
                    // deletion part must come last so its RETURN cannot skip the recalculation.
                    // SourceReassignOption.DeleteItem and ZeroItemEffort fill @DeleteOrLock and
                    // @ZeroOut, which are compared with the cookie option. Query is called only to
                    // run the batch; its result is discarded.
                    connection.Query(string.Join(Environment.NewLine, 
                        string.Format(DeclareVariablesQuery,
                            SourceReassignOption.DeleteItem,
                            SourceReassignOption.ZeroItemEffort,
                            executionContext.ResourceId.ToString()
                            ), PrecalculateQuery, HandleDeletionQuery)
                        .ParseQueryForTempDb(executionContext.ResourceId));
                }
            }
        }
    }
}
