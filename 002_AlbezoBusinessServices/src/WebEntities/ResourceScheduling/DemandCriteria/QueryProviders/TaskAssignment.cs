/*
 * Builds the SQL text that gathers task assignments as resource demand and then flags and trims
 * the resulting demand rows. The class only returns strings and executes nothing. The prepared
 * statement fills #Assignment and #PastActuals. The insert statement turns each #Assignment row
 * into one row of display columns. The edit statement sets EditAccess and DeleteAccess on
 * [~ResourceDemandItems], and the view statement deletes rows the resource may not see. The
 * scripts share temp tables within one session and expect variables such as @ResourceId, @NullId,
 * @StartDate and @PNDUnit to be declared by the batch that runs them.
 */
namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandCriteria.QueryProviders
{
    using System.Collections.Generic;
    using System.Linq;

    using Albezo.BusinessServices;
    using Albezo.BusinessServices.ResourceScheduling;
    using Albezo.CommonServices.Extensions;
    using Albezo.WebApi.Models.ResourceScheduling;

    /// <summary>
    /// Provides Demand data queries to demand data procedure.
    /// </summary>
    public sealed class TaskAssignment : DemandQueryBase, IDemandQuery
    {
        #region Statements

        private const string EditAclStatement =
        @"DECLARE @TaskList TABLE
(ProjectId               UNIQUEIDENTIFIER,
 TaskId                  UNIQUEIDENTIFIER,
 IsSummary               BIT DEFAULT(0),
 IsCoManager             BIT DEFAULT(0),
 IsManager               BIT DEFAULT(0),
 AllowSummaryTaskMgrEdit BIT DEFAULT(0),
 IsSummaryTaskMgr        BIT DEFAULT(0),
 CoMgrAssignSumTask      BIT DEFAULT(0),
 PMLevel                 TINYINT
);

DECLARE @ProjectList TABLE   
(
	  ProjectId				UNIQUEIDENTIFIER, 
	  PMLevel				TINYINT ,
	  CoMgrAssignSumTask	BIT
) 


INSERT INTO   @ProjectList   (ProjectId,PMLevel, CoMgrAssignSumTask ) 
SELECT a.ProjectId, [dbo].[F_IsProjectManager] (a.ProjectId, @ResourceId ), p.CoMgrAssignSumTask
FROM   (SELECT  DisTinct ProjectId  FROM  #Assignment)  a
INNER JOIN Project p WITH (NOLOCK) ON a.ProjectId =p.ProjectId  AND p.Deleted=0x0

     INSERT INTO @TaskList
     (ProjectId,
      TaskId,
      IsManager,
      IsCoManager,
      PMLevel,
      CoMgrAssignSumTask
     )
            SELECT p.ProjectId,
                   tt.TaskId,
                   CASE
                       WHEN p.PMLevel = 1
                       THEN 0x01
                       ELSE 0x00
                   END AS IsManager,
                   CASE
                       WHEN p.PMLevel = 2
                       THEN 0x01
                       ELSE 0x00
                   END AS IsCoManager,
                   p.PMLevel,
                   p.CoMgrAssignSumTask
            FROM  @ProjectList  p 
			INNER JOIN 
			(Select DISTINCT  a.TaskId, ProjectId FROM  #Assignment a)  tt
			ON  tt.ProjectId =p.ProjectId;
	    
--Update list set all tasks where the task is a summary task          
UPDATE @TaskList
  SET
      IsSummary = 1
FROM @TaskList TaskList
WHERE TaskId IN
(
    SELECT t1.TaskId
    FROM Tasks t1 WITH (NOLOCK)
    WHERE t1.ProjectId = TaskList.ProjectId
          AND t1.Deleted = 0x00
          AND EXISTS
    (
        SELECT 1
        FROM Tasks t2 WITH (NOLOCK)
        WHERE t2.wbs = t1.wbs+'.1'
              AND t2.ProjectId = t1.ProjectId
              AND t2.Deleted = 0x00
    )
);

--Set summary task manager to see edit link in ALW for summary task itself. 
UPDATE @TaskList
  SET
      IsSummaryTaskMgr = CASE
                             WHEN tt.TaskId = t1.TaskId
                             THEN 0
                             ELSE 1
                         END
FROM @TaskList tt
     INNER JOIN Tasks t WITH (NOLOCK) ON tt.TaskId = t.TaskId
                                         AND t.Deleted = 0x00
     INNER JOIN Project p WITH (NOLOCK) ON p.ProjectId = t.ProjectId
                                           AND t.ProjectId = p.ProjectId
     INNER JOIN Tasks t1 WITH (NOLOCK) ON t.ProjectId = t1.ProjectId
                                          AND t1.Deleted = 0x00
                                          AND t.WBS+N'.' = LEFT(t1.WBS, LEN(t.WBS) + 1)
WHERE tt.PMLevel = 0
      AND EXISTS
(
    SELECT TOP 1 *
    FROM TaskAssignment ta WITH (NOLOCK)
    WHERE ta.Deleted = 0
          AND ta.ResourceId = @ResourceId
          AND ta.TaskId = t.TaskId
);

UPDATE @TaskList
  SET
      IsSummaryTaskMgr = 1
FROM @TaskList tt
     INNER JOIN Tasks t WITH (NOLOCK) ON tt.ProjectId = t.ProjectId
                                         AND t.Deleted = 0x00
                                         AND tt.TaskId = t.TaskId
     INNER JOIN Tasks t1 WITH (NOLOCK) ON t.ProjectId = t1.ProjectId
                                          AND CHARINDEX(t1.OBS, t.OBS) > 0
                                          AND t1.Deleted = 0x00
                                          AND t1.OBS <> t.OBS
     INNER JOIN TaskAssignment ta WITH (NOLOCK) ON t1.TaskId = ta.TaskId
                                                   AND ta.Deleted = 0x00
                                                   AND ta.ResourceId = @ResourceId
WHERE tt.PMLevel = 0;

--Updating Allow summary task managers flag only on sub tasks
UPDATE @TaskList
  SET
      AllowSummaryTaskMgrEdit = 1
FROM @TaskList TaskList
     INNER JOIN Tasks ts WITH (NOLOCK) ON TaskList.ProjectId = ts.ProjectId
                                          AND ts.Deleted = 0x00
                                          AND TaskList.TaskId = ts.TaskId
     INNER JOIN
(
    SELECT DISTINCT
           t.WBS
    FROM @TaskList tt
         INNER JOIN Tasks t1 WITH (NOLOCK) ON tt.ProjectId = t1.ProjectId
                                              AND t1.Deleted = 0x00
                                              AND tt.TaskId = t1.TaskId
         INNER JOIN Tasks t WITH (NOLOCK) ON t.Deleted = 0x00
                                             AND t.ProjectId = tt.ProjectId
                                             AND t1.WBS LIKE t.WBS+'.%'
                                             AND EXISTS
    (
        SELECT TOP 1 1
        FROM TaskAssignment ta WITH (NOLOCK)
        WHERE ta.Deleted = 0x00
              AND ta.TaskId = t.TaskId
              AND ta.ResourceId = @ResourceId
    )
                                             AND NOT EXISTS
    (
        SELECT TOP 1 1
        FROM Tasks t2 WITH (NOLOCK)
        WHERE t2.Deleted = 0x00
              AND t2.ProjectId = tt.ProjectId
              AND t.WBS LIKE t2.WBS+'.%'
              AND EXISTS
        (
            SELECT TOP 1 1
            FROM TaskAssignment ta2 WITH (NOLOCK)
            WHERE ta2.Deleted = 0x00
                  AND ta2.TaskId = t2.TaskId
                  AND ta2.ResourceId = @ResourceId
        )
    )
) tt ON ts.WBS LIKE tt.WBS+'.%'
     INNER JOIN Project p WITH (NOLOCK) ON TaskList.ProjectId = p.ProjectId
                                           AND p.SumMgrEdItTask = 0x01;

UPDATE [~ResourceDemandItems]
  SET
      EditAccess = CASE
                       WHEN t.IsSummaryTaskMgr = 0x01
                            AND t.AllowSummaryTaskMgrEdit = 0x01
                       THEN 0x01
                       WHEN t.IsManager = 0x01
                       THEN 0x01
                       WHEN t.IsCoManager = 0x01
                            AND (t.IsSummary = 0x00 OR t.CoMgrAssignSumTask = 0x01)
                       THEN 0x01
                       ELSE 0x00
                   END,      
      DeleteAccess = CASE
                         WHEN t.IsSummaryTaskMgr = 0x01
                              AND t.AllowSummaryTaskMgrEdit = 0x01
                         THEN 0x01
                         WHEN t.IsManager = 0x01
                         THEN 0x01
                         WHEN t.IsCoManager = 0x01
                              AND (t.IsSummary = 0x00 OR t.CoMgrAssignSumTask = 0x01)
                         THEN 0x01
                         ELSE 0x00
                     END
FROM [~ResourceDemandItems] di WITH (NOLOCK)
     INNER JOIN @TaskList t ON di.Entity_Name_Id = t.ProjectId
                               AND di.TaskId = t.TaskId
WHERE di.EntityType = 'PRJ';";

        private const string PreparedStatement =
        @"
CREATE TABLE #PastActuals 
(TaskAssignmentId UNIQUEIDENTIFIER, 
 StartDate        DATETIME, 
 ActualHours      NUMERIC(12, 5), 
 ActualStart      DATETIME, 
 ActualFinish     DATETIME,
 PRIMARY KEY(TaskAssignmentId)
);

IF @StartDate IS NULL
   AND @FinishDate IS NULL
    BEGIN
        SET @StartDate = dbo.F_DropTime(GETDATE());
        SET @FinishDate = DATEADD(dd, @DaysToDisplay, @StartDate);
END;

INSERT INTO #Assignment
(ProjectId, 
 Taskid, 
 TaskAssignmentId, 
 ResourceId, 
 RequestedResourceId, 
 RequestId, 
 PlannedStart, 
 PlannedFinish, 
 PlannedHours, 
 PlannedDays, 
 PlannedFTE, 
 ManagerComment, 
 FunctionId, 
 SoftBooked, 
 ConversionToDay, 
 LoadingMethod, 
 Locked, 
 IncludeInRD, 
 Duration, 
 TaskStatus, 
 RequestNumber, 
 CurrentStatus, 
 [Committed]
)
       SELECT t.ProjectId, 
              t.TaskId, 
              ta.TaskAssignmentId, 
              ISNULL(ta.ResourceId, @NullId), 
              @NullId, 
              ISNULL(ta.RequestId, @NullId), 
              ta.PlannedStart, 
              ta.PlannedFinish, 
              ta.PlannedHours, 
              ta.PlannedDays, 
              ta.PlannedFTE, 
              ta.ManagerComment, 
              ta.FunctionId, 
              ta.SoftBooked, 
              ta.ConversionToDay, 
              ta.LoadingMethod, 
              ta.Locked, 
              ta.IncludeInRD, 
              ta.Duration, 
              ta.TaskStatus, 
              '', 
              '', 
              sc.[Committed]
       FROM [~DemandResources] r WITH(NOLOCK)
            INNER JOIN TaskAssignment ta WITH(NOLOCK) ON r.ResourceId = ISNULL(ta.ResourceId, @NullId)
            INNER JOIN Tasks t WITH(NOLOCK) ON ta.Taskid = t.TaskId
                                               AND ta.Deleted = 0x00
                                               AND t.Deleted = 0x00
            INNER JOIN Project p WITH(NOLOCK) ON p.Deleted = 0x00
                                                 AND ta.ProjectId = p.ProjectId
                                                 AND p.ProjectStatus <> 'C' 
            AND (@ProjectCriteriaExists = 0x0  OR EXISTS( SELECT TOP 1 1 FROM  @ProjectCriteria pcr WHERE p.ProjectId = pcr.Id))
            INNER JOIN Engagement e WITH(NOLOCK) ON p.EngagementId = e.EngagementId
                                                    AND e.Deleted = 0x00
            INNER JOIN BillingOfficeInvoiceDefaults boid WITH(NOLOCK) ON e.BillingOfficeId = boid.BillingOfficeId
            INNER JOIN ScenarioCommittedStatus sc WITH(NOLOCK) ON p.ProjectStatus = sc.StatusCode
                                                                  AND sc.Type = 'PRJ'
                                                                  AND sc.SoftBooked = ta.SoftBooked
                                                                  AND sc.HistogramIncluded = 0x01
       WHERE ISNULL(ta.ResourceId, @NullId) <> @NullId
             AND (ISNULL(ta.RequestId, @NullId) = @NullId  OR  e.AllowTaskResourceRequest = 0x00 OR boid.RestrictTaskAssignments = 0x00)
             AND ISNULL(ta.TaskStatus, '') <> 'C'
             AND @StartDate <= ta.PlannedFinish
             AND ta.PlannedStart <= @FinishDate;
INSERT INTO #Assignment
(ProjectId, 
 Taskid, 
 TaskAssignmentId, 
 ResourceId, 
 RequestedResourceId, 
 RequestId, 
 PlannedStart, 
 PlannedFinish, 
 PlannedHours, 
 PlannedDays, 
 PlannedFTE, 
 ManagerComment, 
 FunctionId, 
 SoftBooked, 
 ConversionToDay, 
 LoadingMethod, 
 Locked, 
 IncludeInRD, 
 Duration, 
 TaskStatus, 
 RequestNumber, 
 CurrentStatus, 
 [Committed]
)
       SELECT t.ProjectId, 
              t.TaskId, 
              ta.TaskAssignmentId, 
              ISNULL(ta.ResourceId, @NullId), 
              ISNULL(prr.RequestedResourceId, @NullId), 
              ISNULL(ta.RequestId, @NullId), 
              ta.PlannedStart, 
              ta.PlannedFinish, 
              ta.PlannedHours, 
              ta.PlannedDays, 
              ta.PlannedFTE, 
              ta.ManagerComment, 
              ta.FunctionId, 
              ta.SoftBooked, 
              ta.ConversionToDay, 
              ta.LoadingMethod, 
              ta.Locked, 
              ta.IncludeInRD, 
              ta.Duration, 
              ta.TaskStatus, 
              ISNULL(prr.RequestNumber, ''), 
              prr.CurrentStatus, 
              sc.[Committed]
       FROM [~DemandResources] r WITH(NOLOCK)
            INNER JOIN TaskAssignment ta WITH(NOLOCK) ON r.ResourceId = ISNULL(ta.ResourceId, @NullId)
            INNER JOIN Tasks t WITH(NOLOCK) ON ta.Taskid = t.TaskId
                                               AND ta.Deleted = 0x00
                                               AND t.Deleted = 0x00
            INNER JOIN Project p WITH(NOLOCK) ON p.Deleted = 0x00
                                                 AND ta.ProjectId = p.ProjectId
                                                 AND p.ProjectStatus <> 'C'
            AND (@ProjectCriteriaExists = 0x0  OR EXISTS( SELECT TOP 1 1 FROM  @ProjectCriteria pcr WHERE p.ProjectId = pcr.Id))
            INNER JOIN ScenarioCommittedStatus sc WITH(NOLOCK) ON p.ProjectStatus = sc.StatusCode
                                                                  AND sc.Type = 'PRJ'
                                                                  AND sc.SoftBooked = ta.SoftBooked
                                                                  AND sc.HistogramIncluded = 0x01
            INNER JOIN Engagement e WITH(NOLOCK) ON p.EngagementId = e.EngagementId
                                                    AND e.Deleted = 0x00
            INNER JOIN BillingOfficeInvoiceDefaults boid WITH(NOLOCK) ON e.BillingOfficeId = boid.BillingOfficeId
            INNER JOIN ProjectedResourcesRequest prr WITH(NOLOCK) ON ta.RequestId = prr.RequestId
                                                                     AND boid.RestrictTaskAssignments = 0x01
                                                                     AND e.AllowTaskResourceRequest = 0x01
       WHERE NOT EXISTS
       (
           SELECT TOP 1 1
           FROM #Assignment a
           WHERE a.TaskAssignmentId = ta.TaskAssignmentId
       )
             AND ISNULL(ta.ResourceId, @NullId) <> @NullId
             AND ISNULL(ta.RequestId, @NullId) <> @NullId
             AND ISNULL(ta.TaskStatus, '') <> 'C'
             AND @StartDate <= ta.PlannedFinish
             AND ta.PlannedStart <= @FinishDate;
INSERT INTO #Assignment
(ProjectId, 
 Taskid, 
 TaskAssignmentId, 
 ResourceId, 
 RequestedResourceId, 
 RequestId, 
 PlannedStart, 
 PlannedFinish, 
 PlannedHours, 
 PlannedDays, 
 PlannedFTE, 
 ManagerComment, 
 FunctionId, 
 SoftBooked, 
 ConversionToDay, 
 LoadingMethod, 
 Locked, 
 IncludeInRD, 
 Duration, 
 TaskStatus, 
 RequestNumber, 
 CurrentStatus, 
 [Committed]
)
       SELECT t.ProjectId, 
              t.TaskId, 
              ta.TaskAssignmentId, 
              ISNULL(ta.ResourceId, @NullId), 
              ISNULL(prr.RequestedResourceId, @NullId), 
              ISNULL(ta.RequestId, @NullId), 
              ta.PlannedStart, 
              ta.PlannedFinish, 
              ta.PlannedHours, 
              ta.PlannedDays, 
              ta.PlannedFTE, 
              ta.ManagerComment, 
              ta.FunctionId, 
              ta.SoftBooked, 
              ta.ConversionToDay, 
              ta.LoadingMethod, 
              ta.Locked, 
              ta.IncludeInRD, 
              ta.Duration, 
              ta.TaskStatus, 
              ISNULL(prr.RequestNumber, ''), 
              prr.CurrentStatus, 
              sc.[Committed]
       FROM [~DemandResources] r WITH(NOLOCK)
            INNER JOIN ProjectedResourcesRequest prr WITH(NOLOCK) ON r.ResourceId = ISNULL(prr.RequestedResourceId, @NullId)
            INNER JOIN TaskAssignment ta WITH(NOLOCK) ON ta.RequestId = prr.RequestId
            INNER JOIN Tasks t WITH(NOLOCK) ON ta.Taskid = t.TaskId
                                               AND ta.Deleted = 0x00
                                               AND t.Deleted = 0x00
            INNER JOIN Project p WITH(NOLOCK) ON p.Deleted = 0x00
                                                 AND ta.ProjectId = p.ProjectId
                                                 AND p.ProjectStatus <> 'C'
            AND (@ProjectCriteriaExists = 0x0  OR EXISTS( SELECT TOP 1 1 FROM  @ProjectCriteria pcr WHERE p.ProjectId = pcr.Id))
            INNER JOIN Engagement e WITH(NOLOCK) ON p.EngagementId = e.EngagementId
                                                    AND e.Deleted = 0x00
            INNER JOIN BillingOfficeInvoiceDefaults boid WITH(NOLOCK) ON e.BillingOfficeId = boid.BillingOfficeId
                                                                         AND boid.RestrictTaskAssignments = 0x01
                                                                         AND e.AllowTaskResourceRequest = 0x01
            INNER JOIN ScenarioCommittedStatus sc WITH(NOLOCK) ON p.ProjectStatus = sc.StatusCode
                                                                  AND sc.Type = 'PRJ'
                                                                  AND sc.SoftBooked = ta.SoftBooked
                                                                  AND sc.HistogramIncluded = 0x01
       WHERE NOT EXISTS
       (
           SELECT TOP 1 1
           FROM #Assignment a
           WHERE a.TaskAssignmentId = ta.TaskAssignmentId
       )
             AND ISNULL(ta.RequestId, @NullId) <> @NullId
             AND ISNULL(ta.ResourceId, @NullId) = @NullId
             AND ISNULL(prr.RequestedResourceId, @NullID) <> @NullId
             AND ISNULL(ta.TaskStatus, '') <> 'C'
             AND ISNULL(prr.CurrentStatus, '') NOT IN('CAN', 'CAI', 'CAR', 'REJ', 'DEL')
            AND @StartDate <= ta.PlannedFinish
            AND ta.PlannedStart <= @FinishDate;
INSERT INTO #Assignment
(ProjectId, 
 Taskid, 
 TaskAssignmentId, 
 ResourceId, 
 RequestedResourceId, 
 RequestId, 
 PlannedStart, 
 PlannedFinish, 
 PlannedHours, 
 PlannedDays, 
 PlannedFTE, 
 ManagerComment, 
 FunctionId, 
 SoftBooked, 
 ConversionToDay, 
 LoadingMethod, 
 Locked, 
 IncludeInRD, 
 Duration, 
 TaskStatus, 
 RequestNumber, 
 CurrentStatus, 
 [Committed]
)
       SELECT t.ProjectId, 
              t.TaskId, 
              ta.TaskAssignmentId, 
              ISNULL(ta.ResourceId, @NullId), 
              ISNULL(prr.RequestedResourceId, @NullId), 
              ISNULL(ta.RequestId, @NullId), 
              ta.PlannedStart, 
              ta.PlannedFinish, 
              ta.PlannedHours, 
              ta.PlannedDays, 
              ta.PlannedFTE, 
              ta.ManagerComment, 
              ta.FunctionId, 
              ta.SoftBooked, 
              ta.ConversionToDay, 
              ta.LoadingMethod, 
              ta.Locked, 
              ta.IncludeInRD, 
              ta.Duration, 
              ta.TaskStatus, 
              ISNULL(prr.RequestNumber, ''), 
              prr.CurrentStatus, 
              sc.[Committed]
       FROM @AccessibleWorkgroups a
            INNER JOIN ProjectedResourcesRequest prr WITH(NOLOCK) ON prr.ManagerWorkgroupId = a.WorkgroupId
            INNER JOIN TaskAssignment ta WITH(NOLOCK) ON ta.RequestId = prr.RequestId
            INNER JOIN Tasks t WITH(NOLOCK) ON ta.Taskid = t.TaskId
                                               AND ta.Deleted = 0x00
                                               AND t.Deleted = 0x00
            INNER JOIN Project p WITH(NOLOCK) ON p.Deleted = 0x00
                                                 AND ta.ProjectId = p.ProjectId
                                                 AND p.ProjectStatus <> 'C'
            AND (@ProjectCriteriaExists = 0x0  OR EXISTS( SELECT TOP 1 1 FROM  @ProjectCriteria pcr WHERE p.ProjectId = pcr.Id))
            INNER JOIN Engagement e WITH(NOLOCK) ON p.EngagementId = e.EngagementId
                                                    AND e.Deleted = 0x00
            INNER JOIN BillingOfficeInvoiceDefaults boid WITH(NOLOCK) ON e.BillingOfficeId = boid.BillingOfficeId
                                                                         AND boid.RestrictTaskAssignments = 0x01
                                                                         AND e.AllowTaskResourceRequest = 0x01
            INNER JOIN ScenarioCommittedStatus sc WITH(NOLOCK) ON p.ProjectStatus = sc.StatusCode
                                                                  AND sc.Type = 'PRJ'
                                                                  AND sc.SoftBooked = ta.SoftBooked
                                                                  AND sc.HistogramIncluded = 0x01
       WHERE NOT EXISTS
       (
           SELECT TOP 1 1
           FROM #Assignment a
           WHERE a.TaskAssignmentId = ta.TaskAssignmentId
       )
             AND ISNULL(ta.RequestId, @NullId) <> @NullId
             AND ISNULL(ta.ResourceId, @NullId) = @NullId
             AND ISNULL(prr.RequestedResourceId, @NullID) = @NullId
             AND ISNULL(prr.ManagerWorkgroupId, @NullId) <> @NullId
             AND ISNULL(ta.TaskStatus, '') <> 'C'
             AND ISNULL(prr.CurrentStatus, '') NOT IN('CAN', 'CAI', 'CAR', 'REJ', 'DEL')
            AND @StartDate <= ta.PlannedFinish
            AND ta.PlannedStart <= @FinishDate;
UPDATE #Assignment
  SET 
      ID = tt.ID
FROM #Assignment a
     INNER JOIN
(
    SELECT MAX(di.ID) ID, 
           a.TaskAssignmentId
    FROM DemandItems di WITH(NOLOCK)
         INNER JOIN #Assignment a ON di.EntityId = a.TaskAssignmentId
    GROUP BY a.TaskAssignmentId
) tt ON a.TaskAssignmentId = tt.TaskAssignmentId;
IF @TIMECONTROL = 'A'
    INSERT INTO #PastActuals
    (TaskAssignmentId, 
     StartDate, 
     ActualHours, 
     ActualStart, 
     ActualFinish
    )
           SELECT a.TaskAssignmentId, 
                  fp.StartDate, 
                  SUM(CASE @PNDUnit
                          WHEN 'H'
                          THEN t.RegularHours + t.OverTimeHours
                          ELSE t.RegularDay + t.OvertimeDay
                      END) ActualHours, 
                  MIN(t.TimeDate) ActualStart, 
                  MAX(t.TimeDate) ActualFinish
           FROM #Assignment a
                INNER JOIN ProjectFiscalOffice po WITH(NOLOCK) ON po.ProjectId = a.ProjectId
                INNER JOIN FiscalPeriod fp WITH(NOLOCK) ON po.FPBillingOfficeId = fp.BillingOfficeId
                                                           AND fp.Deleted = 0x0
                                                           AND @CurrentDate BETWEEN fp.StartDate AND fp.EndDate
                LEFT JOIN Time t WITH(NOLOCK) ON a.TaskId = t.TaskId
                                                  AND a.ResourceId = t.ResourceId
                                                  AND t.TimeDate < fp.StartDate
                                                  AND t.ApprovalStatus = 'A'
           GROUP BY a.TaskAssignmentId, 
                    fp.StartDate;
    ELSE
    IF @TIMECONTROL = 'S'
        INSERT INTO #PastActuals
        (TaskAssignmentId, 
         StartDate, 
         ActualHours, 
         ActualStart, 
         ActualFinish
        )
               SELECT a.TaskAssignmentId, 
                      fp.StartDate, 
                      SUM(CASE @PNDUnit
                              WHEN 'H'
                              THEN t.RegularHours + t.OverTimeHours
                              ELSE t.RegularDay + t.OvertimeDay
                          END) ActualHours, 
                      MIN(t.TimeDate) ActualStart, 
                      MAX(t.TimeDate) ActualFinish
               FROM #Assignment a 
                    INNER JOIN ProjectFiscalOffice po WITH(NOLOCK) ON po.ProjectId = a.ProjectId
                    INNER JOIN FiscalPeriod fp WITH(NOLOCK) ON po.FPBillingOfficeId = fp.BillingOfficeId
                                                               AND fp.Deleted = 0x0
                                                               AND @CurrentDate BETWEEN fp.StartDate AND fp.EndDate
                    LEFT JOIN Time t WITH(NOLOCK) ON a.TaskId = t.TaskId
                                                      AND a.ResourceId = t.ResourceId
                                                      AND t.TimeDate < fp.StartDate
                                                      AND t.SubmittedForApproval = 0x1
               GROUP BY a.TaskAssignmentId, 
                        fp.StartDate;
        ELSE
        INSERT INTO #PastActuals
        (TaskAssignmentId, 
         StartDate, 
         ActualHours, 
         ActualStart, 
         ActualFinish
        )
               SELECT a.TaskAssignmentId, 
                      fp.StartDate, 
                      SUM(CASE @PNDUnit
                              WHEN 'H'
                              THEN t.RegularHours + t.OverTimeHours
                              ELSE t.RegularDay + t.OvertimeDay
                          END) ActualHours, 
                      MIN(t.TimeDate) ActualStart, 
                      MAX(t.TimeDate) ActualFinish
               FROM #Assignment a 
                    INNER JOIN ProjectFiscalOffice po WITH(NOLOCK) ON po.ProjectId = a.ProjectId
                    INNER JOIN FiscalPeriod fp WITH(NOLOCK) ON po.FPBillingOfficeId = fp.BillingOfficeId
                                                               AND fp.Deleted = 0x0
                                                               AND @CurrentDate BETWEEN fp.StartDate AND fp.EndDate
                    LEFT JOIN Time t WITH(NOLOCK) ON a.TaskId = t.TaskId
                                                      AND a.ResourceId = t.ResourceId
                                                      AND t.TimeDate < fp.StartDate
               GROUP BY a.TaskAssignmentId, 
                        fp.StartDate;
        ";

        private const string InsertStatement = @"
SELECT 
CASE
           WHEN rs.ShowAssignedResource = 0x00
                AND sc.RequestId <> @NullId
                AND ISNULL(dr.ResourceType, 'N') = 'N'
           THEN sc.RequestedResourceId
           ELSE sc.ResourceId
       END,
       CASE
           WHEN rs.ShowAssignedResource = 0x00
                AND sc.RequestId  <> @NullId
                AND ISNULL(dr.ResourceType, 'N') = 'N'
           THEN ISNULL(r2.Name, '')
           ELSE ISNULL(r.Name, '')
       END,
       ISNULL(w.WorkgroupId, @NullId),
       ISNULL(w.Name, ''),
       f.FunctionId,
       ISNULL(f.Name, ''),
       ISNULL(CASE
                  WHEN rs.ShowAssignedResource = 0x00
                       AND ISNULL(sc.RequestId, @NullId) <> @NullId
                       AND ISNULL(dr.ResourceType, 'N') = 'N'
                  THEN rl2.ResourceLocationId
                  ELSE rl.ResourceLocationId
              END, @NullId),
       ISNULL(CASE
                  WHEN rs.ShowAssignedResource = 0x00
                       AND ISNULL(sc.RequestId, @NullId) <> @NullId
                       AND ISNULL(dr.ResourceType, 'N') = 'N'
                  THEN rl2.Description
                  ELSE rl.Description
              END, ''),
       t.projectId,
       p.Name,
      'PRJ',
       @Project, 
       sc.TaskAssignmentId,
       t.Name,
       sc.PlannedStart,
       sc.PlannedFinish,
       CASE @PNDUnit
           WHEN 'H'
           THEN sc.PlannedHours
           WHEN 'D'
           THEN sc.PlannedDays
           ELSE sc.PlannedFTE
       END,
       0 EstimatedHours,
       sc.RequestId,
       sc.RequestNumber, 
       ISNULL(rrs.Description, ''),
     
        sc.RequestedResourceId,
           
       ISNULL(r2.Name, ''),
       CASE
           WHEN ISNULL(prh.Details, '') <> ''
           THEN prh.Details
           ELSE ISNULL(sc.ManagerComment, '')
       END,
       p.Billable Entity_Billable,
       t.Billable Task_Billable,
       sc.[Committed],
       sc.FunctionId,
       ISNULL(fi.Name, ''),
       sc.SoftBooked,
       sc.ConversionToDay,
       t.TaskId,
       {0} EditAccess,
       {0} DeleteAccess,
       CASE
           WHEN pa.StartDate IS NULL
           THEN CASE
                    WHEN sc.LoadingMethod IN(0, 3)
                    THEN 3
                    ELSE 4
                END
           ELSE sc.LoadingMethod
       END Item_LoadingMethodId,
       CAST(CASE
               WHEN pa.StartDate IS NULL
               THEN CASE
                        WHEN sc.LoadingMethod IN(0, 3)
                        THEN 3
                        ELSE 4
                    END
               ELSE sc.LoadingMethod
           END AS NVARCHAR(1)) + ' - ' + ISNULL(wlm.Description, '') Item_LoadingMethod,
       CASE
           WHEN sc.TaskStatus = 'C'
           THEN 0x01
           ELSE 0x0
       END, 
       sc.Locked,
       sc.IncludeInRD,
       pa.StartDate CurrentFPDate, 
         CASE
           WHEN rs.ShowAssignedResource = 0x00
                AND ISNULL(sc.RequestId, @NullId) <> @NullId
                AND ISNULL(dr.ResourceType, 'N') = 'N'
           THEN 0x01
           ELSE 0x00
       END Entity_IsRequestedResource, 
       sc.Duration ,
       boid.AllowSoftBooking,
	    ISNULL(pa.ActualHours,0),
		pa.ActualStart,
		pa.ActualFinish
FROM #Assignment  sc
     INNER JOIN Tasks t WITH (NOLOCK) ON sc.Taskid = t.TaskId
     INNER JOIN Project p WITH (NOLOCK) ON p.Deleted = 0x00
                                           AND t.ProjectId = p.ProjectId
                                           AND p.ProjectStatus <> 'C'
     AND (@ProjectCriteriaExists = 0x0  OR EXISTS( SELECT TOP 1 1 FROM  @ProjectCriteria pcr WHERE p.ProjectId = pcr.Id))
     INNER JOIN Engagement e WITH (NOLOCK) ON p.EngagementId = e.EngagementId
                                              AND e.Deleted = 0x00
     INNER JOIN BillingOfficeInvoiceDefaults boid WITH (NOLOCK) ON e.BillingOfficeId = boid.BillingOfficeId
	 LEFT OUTER JOIN #PastActuals pa  ON sc.TaskAssignmentId =pa.TaskAssignmentId
     LEFT OUTER JOIN ResourceRequestStatus rrs WITH (NOLOCK) ON sc.CurrentStatus = rrs.Code
     LEFT JOIN FunctionDescription fi WITH (NOLOCK) ON fi.Deleted = 0x00
                                               AND fi.FunctionId = sc.FunctionId
     LEFT JOIN WorkSheetLoadingMethod wlm WITH (NOLOCK) ON 
                                         wlm.Code = CASE
                                                    WHEN pa.StartDate IS NULL
                                                    THEN CASE
                                                        WHEN sc.LoadingMethod IN(0, 3)
                                                        THEN 3
                                                        ELSE 4
                                                        END
                                                    ELSE sc.LoadingMethod
                                                    END
     CROSS APPLY
(
    SELECT ShowAssignedResource
    FROM [~RSWSettings] rs
) rs
     OUTER APPLY
(
    SELECT TOP 1 prh.DeTails
    FROM ProjectedResourcesHistory prh WITH (NOLOCK)
    WHERE prh.RequestId = sc.RequestId ORDER BY prh.CreatedOn DESC
) prh
     LEFT JOIN [~DemandResources] dr ON sc.ResourceId = dr.ResourceId
     LEFT JOIN [Resources] r WITH (NOLOCK) ON dr.ResourceId = r.ResourceId
                                              AND r.Deleted = 0x00
     LEFT JOIN ResourceAddress ra WITH (NOLOCK) ON ra.ResourceId = r.ResourceId
     LEFT JOIN ResourceLocation rl WITH (NOLOCK) ON ra.ResourceLocationId= rl.ResourceLocationId AND rl.Deleted =0x0
     LEFT JOIN [Resources] r2 WITH (NOLOCK) ON ISNULL(CASE
                                                          WHEN sc.RequestId IS NULL
                                                          THEN @NullId
                                                          ELSE sc.RequestedResourceId
                                                      END, @NullId) = r2.ResourceId
                                               AND r2.Deleted = 0x00
     LEFT JOIN ResourceAddress ra2 WITH (NOLOCK) ON ra2.ResourceId = r2.ResourceId
     LEFT JOIN ResourceLocation rl2 WITH (NOLOCK) ON ra2.ResourceLocationId= rl2.ResourceLocationId AND rl2.Deleted =0x0
     LEFT JOIN FunctionDescription f WITH (NOLOCK) ON f.FunctionId = CASE
                                                                         WHEN rs.ShowAssignedResource = 0x00
                                                                              AND ISNULL(sc.RequestId, @NullId) <> @NullId
                                                                              AND ISNULL(dr.ResourceType, 'N') = 'N'
                                                                         THEN ISNULL(r2.PrimaryFunctionId, @NullId)
                                                                         ELSE ISNULL(r.PrimaryFunctionId, @NullId)
                                                                     END
                                                      AND f.Deleted = 0x00
     LEFT JOIN WorkGroupMember wm WITH (NOLOCK) ON wm.ResourceId = CASE
                                                                       WHEN rs.ShowAssignedResource = 0x00
                                                                            AND ISNULL(sc.RequestId, @NullId) <> @NullId
                                                                            AND ISNULL(dr.ResourceType, 'N') = 'N'
                                                                       THEN ISNULL(r2.ResourceId, @NullId)
                                                                       ELSE ISNULL(r.ResourceId, @NullId)
                                                                   END
                                                   AND wm.Historical = 0x00
     LEFT JOIN Workgroup w WITH (NOLOCK) ON wm.WorkgroupId = w.WorkgroupId

 WHERE t.Deleted = 0x0
  {1}
";

        private const string ViewAclStatement =
        @"DECLARE @ViewProject BIT= 0x0, @ManageTasks BIT= 0x0;
DECLARE @ViewTasks TABLE
(EngagementId UNIQUEIDENTIFIER,
 ProjectId    UNIQUEIDENTIFIER,
 TaskId       UNIQUEIDENTIFIER,
 WBS          VARCHAR(510),
 Assigned     BIT DEFAULT 0x0,
 Accessible   BIT DEFAULT 0x0
);
INSERT INTO @ViewTasks
(EngagementId,
 ProjectId,
 TaskId,
 WBS
)
       SELECT t.EngagementId,
              t.ProjectId,
              t.TaskId,
              t.WBS
       FROM
       (
           SELECT DISTINCT
                  Taskid
           FROM [~ResourceDemandItems] di WITH (NOLOCK)
           WHERE di.EntityType = 'PRJ'
       ) tt
       INNER JOIN Tasks t WITH (NOLOCK) ON tt.Taskid = t.TasKid;
SELECT @ViewProject = Accessible
FROM dbo.AccessCheck_Feature f
WHERE f.ResourceId = @ResourceId
      AND f.FeatureCode = 'VPJ';     -- View Projects
IF @ViewProject = 0x1
    BEGIN 
        --Assigned resources
        UPDATE @ViewTasks
          SET
              Accessible = 0x1,
              Assigned = 0x1
        FROM @ViewTasks vt
             INNER JOIN TaskAssignment ta WITH (NOLOCK) ON ta.ResourceId = @ResourceId
                                                           AND ta.ProjectId = vt.ProjectId
                                                           AND ta.TaskId = vt.TaskId
                                                           AND ta.Deleted = 0x0;
   
        --Project Managesr
        UPDATE @ViewTasks
          SET
              Accessible = 0x1
        FROM @ViewTasks vt
             INNER JOIN ManageMember mm WITH (NOLOCK) ON mm.ResourceId = @ResourceId
                                                         AND mm.ProjectId = vt.ProjectId
        WHERE vt.Accessible = 0x0;  

        --Project Viewers
        UPDATE @ViewTasks
          SET
              Accessible = 0x1
        FROM @ViewTasks vt
             INNER JOIN ProjectAvailableTo pa WITH (NOLOCK) ON pa.ResourceId = @ResourceId
                                                               AND pa.ProjectId = vt.ProjectId
        WHERE vt.Accessible = 0x0;
        IF EXISTS
        (
            SELECT TOP 1 1
            FROM @ViewTasks
            WHERE Accessible = 0x0
        )
            BEGIN
                SELECT @ManageTasks = Accessible
                FROM dbo.AccessCheck_Feature f
                WHERE f.ResourceId = @ResourceId
                      AND f.FeatureCode = 'MTK';	  -- Manage Tasks 

                IF @ManageTasks = 0x1
                    BEGIN 	
                        -- Project Co-Managers  
                        UPDATE @ViewTasks
                          SET
                              Accessible = 0x1
                        FROM @ViewTasks vt
                             INNER JOIN ProjectCoManageMember pm WITH (NOLOCK) ON pm.ResourceId = @ResourceId
                                                                                  AND pm.ProjectId = vt.ProjectId
                        WHERE vt.Accessible = 0x0;   

                        --Billing office default plan editor (Direct access)
                        UPDATE @ViewTasks
                          SET
                              Accessible = 0x1
                        FROM @ViewTasks vt
                             INNER JOIN Engagement e WITH (NOLOCK) ON vt.EngagementId = e.EngagementId
                             INNER JOIN BOCoManageRes b WITH (NOLOCK) ON e.BillingOfficeId = b.BillingOfficeId
                                                                         AND b.ResourceId = @ResourceId
                        WHERE vt.Accessible = 0x0;  

                        --Billing office default plan editor (indirect access via workgroup)
                        UPDATE @ViewTasks
                          SET
                              Accessible = 0x1
                        FROM @ViewTasks vt
                             INNER JOIN WorkgroupMember wm WITH (NOLOCK) ON wm.ResourceId = @ResourceId
                                                                            AND wm.Historical = 0x0
                             INNER JOIN Engagement e WITH (NOLOCK) ON vt.EngagementId = e.EngagementId
                             INNER JOIN BOCoManageWkgrp b WITH (NOLOCK) ON e.BillingOfficeId = b.BillingOfficeID
                                                                           AND wm.WorkgroupId = b.WorkgroupId
                        WHERE vt.Accessible = 0x0;
                        UPDATE @ViewTasks
                          SET
                              Accessible = 0x1
                        FROM @ViewTasks vt
                        WHERE vt.Accessible = 0x0
                              AND EXISTS
                        (
                            SELECT TOP 1 1
                            FROM @ViewTasks vt2
                            WHERE vt2.Assigned = 0x1
                                  AND vt2.ProjectId = vt.ProjectId
                                  AND vt.WBS LIKE vt2.WBS+'.%'
                        );
                    END;
            END;
    END;
DELETE [~ResourceDemandItems]
FROM [~ResourceDemandItems] di WITH (NOLOCK)
     INNER JOIN @ViewTasks vt ON vt.TaskId = di.TaskId
                                 AND vt.Accessible = 0x00
WHERE di.EntityType = 'PRJ';";

        #endregion

        /// <summary>
        /// Criteria taken from the constructor arguments. Within this class only
        /// ResourceRequestStatusFilterQuery reads it, through ResourceRequestStatusCriteria;
        /// GetInsertQuery works from the criteria passed to each call instead.
        /// </summary>
        private readonly DemandCriteriaModel _criteria;

        /// <summary>
        /// Feature codes from the constructor arguments. In this class only EditAclQuery reads the
        /// set, and only to test for MTK, the code the view statement's own comment labels Manage
        /// Tasks; any other entry changes nothing here.
        /// </summary>
        private readonly ISet<string> _features;

        /// <summary>
        /// Twelve names that match, in order, the last twelve expressions of InsertStatement, from
        /// the loading method id through the three past-actual values; they are handed to GetInsert
        /// along with that statement. Item_Completed pairs with the TaskStatus 'C' flag, and
        /// Item_PastActualHours pairs with ISNULL(pa.ActualHours, 0), so an assignment with no
        /// earlier time shows 0 hours and a NULL start and finish. Adding, removing or reordering
        /// trailing select expressions would break this positional correspondence, so the two lists
        /// have to change together.
        /// </summary>
        private readonly IEnumerable<string> _optionalColumns =
            new List<string>
                {
                    "Item_LoadingMethodId",
                    "Item_LoadingMethod",
                    "Item_Completed",
                    "Item_Locked",
                    "Item_IncludeInRD",
                    "CurrentFPDate",
                    "Entity_IsRequestedResource",
                    "Duration",
                    "AllowSoftBooking",
                    "Item_PastActualHours",
                    "Item_PastActualStart",
                    "Item_PastActualFinish"
                };


        /// <summary>
        /// Takes all of its state from args at construction. Afterwards the query properties need
        /// no further input, and GetInsertQuery needs only its own call arguments. The base
        /// constructor is called with no arguments.
        /// </summary>
        public TaskAssignment(DemandQueriesArgs args) : base()
        {
            // args is checked first because the next two checks read members of it; each check is
            // given the name of the value being tested.
            args.ArgumentIsNotNull("args");
            // Criteria is checked here even though only ResourceRequestStatusFilterQuery reads it
            // later.
            args.Criteria.ArgumentIsNotNull("Criteria");
            // Features has to be present because EditAclQuery calls Contains on the stored set
            // without a null test of its own.
            args.Features.ArgumentIsNotNull("Features");            

            // Kept for ResourceRequestStatusFilterQuery, which reads its
            // ResourceRequestStatusCriteria each time that property is read.
            _criteria = args.Criteria;
            // EditAclQuery tests this set on every read, so whether the edit statement is returned
            // is decided per read, not once at construction.
            _features = args.Features;
        }

        public string EditAclQuery
            => _features.Contains("MTK")
                ? EditAclStatement
                : string.Empty;

        /// <summary>
        /// Passes InsertStatement, the prepared statement, the optional column names and the
        /// per-call criteria and workgroup settings to GetInsert, and returns its result.
        /// InsertStatement reads #Assignment and #PastActuals, which only the prepared statement
        /// fills, so the prepared text has to execute before the insert text in the same session.
        /// The criteria argument governs this call; the stored _criteria is not used here.
        /// </summary>
        public string GetInsertQuery(
            DemandTypeCriteriaModel criteria, 
            WorkgroupSettingsModel workgroupSettings) 
            => GetInsert(
                InsertStatement, 
                criteria, 
                workgroupSettings, 
                _optionalColumns, 
                PreparedStatement);

        /// <summary>
        /// Delegates to GetResourceRequestStatusFilterQuery with DemandType.TaskAssignment and the
        /// request-status criteria held since construction. As an expression-bodied property, it
        /// rebuilds the text on every read.
        /// </summary>
        public string ResourceRequestStatusFilterQuery
            => GetResourceRequestStatusFilterQuery(DemandType.TaskAssignment, _criteria.ResourceRequestStatusCriteria);

        public string ViewAclQuery
            => ViewAclStatement;
    }
}
