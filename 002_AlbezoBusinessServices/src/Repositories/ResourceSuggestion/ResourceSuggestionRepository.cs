/*
 * Suggests up to six resources for a task by running one batched SQL script through Dapper and
 * turning its three result sets into DTOs. GetResourceSuggestionAsync fills the script's three
 * code placeholders with INSERT statements from BuildCodeInserts, which also adds the matching
 * values to the shared DynamicParameters, so both must use the same parameters object before the
 * query runs. The script drops candidates through a chain of filters, subtracts their booked
 * demand from their capacity, and ranks the rest by margin and spare effort. It returns the ranked
 * resources, then their skills, then their competencies, which the method nests into each
 * suggestion.
 */
using Albezo.CommonServices.Framework;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Dapper;
using Albezo.WebApi.Models;
using Albezo.WebApi.Models.ResourceSuggestion;
using Albezo.CommonServices.Extensions;
using Albezo.BusinessServices.Repositories.Resource;


namespace Albezo.BusinessServices.Repositories.ResourceSuggestion
{
    /// <summary>
    /// Has no instance fields. Each call gets its own connection and its own parameter set, so
    /// nothing carries over from one call to the next.
    /// </summary>
    public class ResourceSuggestionRepository : IResourceSuggestionRepository
    {
        private const string ResourceSuggestionQuery = @"
DECLARE @ProjectId UNIQUEIDENTIFIER, 
        @PNDUnit CHAR(1), 
        @ResourceCount TINYINT = 6,
        @CostRateToUse BIT, 
        @Billable BIT, 
        @MaxMargin NUMERIC(27,2) = 9999999999999999999999999.99;

CREATE TABLE #Resources
(ResourceId           UNIQUEIDENTIFIER, 
 ResourceName         NVARCHAR(255), 
 WorkgroupId          UNIQUEIDENTIFIER, 
 FunctionId           UNIQUEIDENTIFIER, 
 FunctionName         NVARCHAR(255), 
 NumberWorkDays       INT DEFAULT 0, 
 PercentAvailableWork NUMERIC(7, 2) DEFAULT 100, 
 HoursPerDay          NUMERIC(5, 3) DEFAULT 0, 
 AvailableEffort      NUMERIC(12, 5) DEFAULT-1, 
 Margin               NUMERIC(27, 2), 
 ExemptFromResRequest BIT, 
 Effort               NUMERIC(12, 5), 
 ConversionToDay      NUMERIC(12, 5), 
 Valid                BIT DEFAULT 0x1, 
 Selected             BIT DEFAULT 0x0
 PRIMARY KEY(ResourceId)
);

CREATE TABLE #ProcessProjectTeam
(ProjectId  UNIQUEIDENTIFIER, 
 ResourceId UNIQUEIDENTIFIER, 
 StartDate  DATE, 
 FinishDate DATE
);

CREATE TABLE #RequestRestrictions
(EngagementId             UNIQUEIDENTIFIER, 
 ProjectId                UNIQUEIDENTIFIER, 
 ProjectTeamRequest       BIT, 
 TaskRequest              BIT, 
 ProjectedResourceRequest BIT
);

DECLARE @ResourceQualifications TABLE(ResourceId UNIQUEIDENTIFIER);

CREATE TABLE #DemandEffort
(ResourceId UNIQUEIDENTIFIER, 
 Effort     NUMERIC(12, 5) DEFAULT 0, 
 Type       VARCHAR(3)
);

CREATE TABLE #SkillCompetency(Code UNIQUEIDENTIFIER);
{0}

CREATE TABLE #SkillCategory
(Code UNIQUEIDENTIFIER
);
{1}

CREATE TABLE #Skill
(Code UNIQUEIDENTIFIER
);
{2}

DECLARE @NULLID UNIQUEIDENTIFIER= '00000000-0000-0000-0000-000000000000';

SELECT @ProjectId = ProjectId, 
       @PNDUnit = PNDUnit
FROM [~PPWSettings] WITH(NOLOCK);

SELECT @Billable = Billable
FROM [~Tasks] WITH (NOLOCK)
WHERE TaskId = @TaskId;

INSERT INTO #Resources
(ResourceId, 
 ResourceName, 
 FunctionId, 
 FunctionName, 
 WorkgroupId, 
 PercentAvailableWork, 
 ExemptFromResRequest, 
 Effort, 
 ConversionToDay
)
       SELECT r.ResourceId, 
              r.Name, 
              fd.FunctionId, 
              fd.Name, 
              wm.WorkgroupId, 
              ISNULL(w.PercentAvailableWork, 0), 
              r.ExemptFromResRequest, 
              @Effort,
              CASE
                  WHEN ISNULL(rp.ConversionToDay, 0) = 0
                  THEN CASE
                           WHEN ISNULL(w.ConversionToDay, 0) = 0
                           THEN CASE
                                    WHEN ISNULL(ss.ConversionToDay, 0) = 0
                                    THEN 8
                                    ELSE ISNULL(ss.ConversionToDay, 0)
                                END
                           ELSE ISNULL(w.ConversionToDay, 0)
                       END
                  ELSE ISNULL(rp.ConversionToDay, 0)
              END
       FROM Resources r WITH(NOLOCK)
            INNER JOIN WorkgroupMember wm WITH(NOLOCK) ON r.ResourceId = wm.ResourceId
                                                          AND wm.Historical = 0x0
            INNER JOIN Workgroup w WITH(NOLOCK) ON w.WorkgroupId = wm.WorkgroupId
            LEFT JOIN FunctionDescription fd WITH(NOLOCK) ON r.PrimaryFunctionId = fd.FunctionId
            LEFT JOIN ResourcePayroll rp WITH(NOLOCK) ON r.ResourceId = rp.ResourceId
            CROSS APPLY ServerSettings ss WITH(NOLOCK)
            CROSS APPLY dbo.FT_AccessCheckWorkgroup(@ResourceId, 0x1) aw
       WHERE w.WorkgroupId = aw.Workgroupid
             AND NOT EXISTS
       (
           SELECT TOP 1 1
           FROM [~TaskAssignment] ta WITH(NOLOCK)
           WHERE r.ResourceId = ta.ResourceId
                 AND ta.TaskId = @TaskId
                 AND ta.UserAction <> 'D'
       );

----Function filter-------------------------------------
IF @FunctionId IS NOT NULL
    BEGIN
        UPDATE #Resources
          SET 
              Valid = 0x0
        FROM #Resources r WITH(NOLOCK)
        WHERE NOT EXISTS
        (
            SELECT TOP 1 1
            FROM ResourceFunction rv WITH(NOLOCK)
            WHERE rv.ResourceId = r.ResourceId
                  AND rv.FunctionId = @FunctionId
        );
END;

------- Skills filter---------------------------------------------------------
IF EXISTS
(
    SELECT TOP 1 1
    FROM #SkillCompetency WITH(NOLOCK)
)
   OR EXISTS
(
    SELECT TOP 1 1
    FROM #SkillCategory WITH(NOLOCK)
)
   OR EXISTS
(
    SELECT TOP 1 1
    FROM #Skill WITH(NOLOCK)
)
    BEGIN
        INSERT INTO @ResourceQualifications(ResourceId)
               SELECT r.ResourceId
               FROM #Resources r WITH(NOLOCK)
                    INNER JOIN ResourceCompetency rc WITH(NOLOCK) ON r.ResourceId = rc.ResourceId
                    INNER JOIN #SkillCompetency sc WITH(NOLOCK) ON rc.CompetencyCode = sc.Code
               WHERE r.Valid = 0x1
               UNION
               SELECT r.ResourceId
               FROM #Resources r WITH(NOLOCK)
                    INNER JOIN ResourceSkill rs WITH(NOLOCK) ON r.ResourceId = rs.ResourceId
                    INNER JOIN #Skill s WITH(NOLOCK) ON rs.SkillCode = s.Code
               WHERE r.Valid = 0x1
               UNION
               SELECT r.ResourceId
               FROM #Resources r WITH(NOLOCK)
                    INNER JOIN ResourceSkill rs WITH(NOLOCK) ON r.ResourceId = rs.ResourceId
                    INNER JOIN #SkillCategory s WITH(NOLOCK) ON rs.SkillCategoryCode = s.Code
               WHERE r.Valid = 0x1;
        UPDATE #Resources
          SET 
              Valid = 0x0
        FROM #Resources r WITH(NOLOCK)
        WHERE r.Valid = 0x1
              AND NOT EXISTS
        (
            SELECT TOP 1 1
            FROM @ResourceQualifications rq
            WHERE rq.ResourceId = r.ResourceId
        );
END;

INSERT INTO #RequestRestrictions
(EngagementId, 
 ProjectId, 
 ProjectTeamRequest, 
 TaskRequest, 
 ProjectedResourceRequest
)
       SELECT p.EngagementId, 
              p.ProjectId,
              CASE
                  WHEN bo.RestrictTaskAssignments = 0x1
                       AND e.AllowPrjResourceRequest = 0x1
                  THEN 0x1
                  ELSE 0x0
              END ProjectTeamRequest,
              CASE
                  WHEN bo.RestrictTaskAssignments = 0x1
                       AND e.AllowTaskResourceRequest = 0x1
                  THEN 0x1
                  ELSE 0x0
              END TaskRequest,
              CASE
                  WHEN bo.RestrictTaskAssignments = 0x1
                       AND e.AllowTaskResourceRequest = 0x0
                       AND e.AllowPrjResourceRequest = 0x0
                       AND (e.OverrideTaskRestriction = 0x0
                            OR bo.AllowOverrideTaskRestriction = 0x0)
                  THEN 0x1
                  ELSE 0x0
              END ProjectedResourceRequest
       FROM Project p WITH(NOLOCK)
            INNER JOIN Engagement e WITH(NOLOCK) ON e.EngagementId = p.EngagementId
            INNER JOIN BillingOfficeInvoiceDefaults bo WITH(NOLOCK) ON bo.BillingOfficeId = e.BillingOfficeId
       WHERE p.ProjectId = @ProjectId;

---- Projected Resources filter ------------------
IF EXISTS
(
    SELECT TOP 1 1
    FROM #RequestRestrictions WITH(NOLOCK)
    WHERE ProjectedResourceRequest = 0x1
)
    BEGIN
        UPDATE #Resources
          SET 
              Valid = 0x0
        FROM #Resources rr WITH(NOLOCK)
        WHERE rr.Valid = 0x1
              AND rr.ExemptFromResRequest = 0x0
              AND NOT EXISTS
        (
            SELECT TOP 1 1
            FROM ProjectedResources pr WITH(NOLOCK)
                 INNER JOIN Project p WITH(NOLOCK) ON p.ProjectId = @ProjectId
                                                      AND pr.EngagementId = p.EngagementId
                                                      AND pr.ResourceId = rr.ResourceId
        );
END;

IF EXISTS
(
    SELECT TOP 1 1
    FROM #RequestRestrictions WITH(NOLOCK)
    WHERE TaskRequest = 0x1
)
    BEGIN
        UPDATE #Resources
          SET 
              Valid = 0x0
        FROM #Resources rr WITH(NOLOCK)
        WHERE rr.Valid = 0x1
              AND rr.ExemptFromResRequest = 0x0;
END;

UPDATE #Resources
  SET 
      NumberWorkDays = t.WorkingDays
FROM #Resources rr WITH(NOLOCK)
     CROSS APPLY
(
    SELECT COUNT(1) WorkingDays
    FROM ResourceNonWorkingDays r WITH(NOLOCK)
    WHERE rr.ResourceId = r.ResourceId
    GROUP BY ResourceId
) t
WHERE rr.Valid = 0x1;

UPDATE #Resources
  SET 
      NumberWorkDays = tt.WorkingDays
FROM #Resources rr WITH(NOLOCK)
     CROSS APPLY
(
    SELECT COUNT(wd.WorkingDate) WorkingDays
    FROM WorkingDays wd WITH(NOLOCK)
    WHERE wd.WorkingDate BETWEEN @Start AND @Finish
          AND NOT EXISTS
    (
        SELECT TOP 1 1
        FROM ResourceNonWorkingDays rnw WITH(NOLOCK)
        WHERE rnw.NonWorkingDate BETWEEN @Start AND @Finish
              AND rnw.ResourceId = rr.ResourceId
              AND rnw.NonWorkingDate = wd.WorkingDate
    )
) tt
WHERE rr.Valid = 0x1;

IF @PNDUnit = 'D'
    BEGIN
        UPDATE #Resources
          SET 
              Effort = (Effort * ConversionToDay);
END;

IF @PNDUnit = 'F'
    BEGIN
        UPDATE #Resources
          SET 
              Effort = (Effort * ConversionToDay * NumberWorkDays);
END;

------- Project team filter---------------------------------------------------------
IF EXISTS
(
    SELECT TOP 1 1
    FROM #RequestRestrictions WITH(NOLOCK)
    WHERE ProjectTeamRequest = 0x1
)
    BEGIN
        INSERT INTO #ProcessProjectTeam
        (ProjectId, 
         ResourceId, 
         StartDate
        )
               SELECT DISTINCT 
                      pt.ProjectId, 
                      pt.ResourceId, 
                      pt.StartDate
               FROM ProjectTeam pt WITH(NOLOCK)
                    INNER JOIN #Resources rr WITH(NOLOCK) ON pt.ResourceId = rr.ResourceId
                                                             AND pt.Deleted = 0
                                                             AND rr.ExemptFromResRequest = 0x0
                                                             AND rr.Valid = 0x1
                                                             AND NOT EXISTS
               (
                   SELECT TOP 1 1
                   FROM ProjectTeam pt2 WITH(NOLOCK)
                        INNER JOIN #Resources rr2 WITH(NOLOCK) ON pt2.ProjectId = pt.ProjectId
                                                                  AND pt2.ResourceId = rr2.ResourceId
                                                                  AND pt2.Deleted = 0
                                                                  AND rr2.ExemptFromResRequest = 0x0
                                                                  AND rr2.Valid = 0x1
                   WHERE pt.ProjectTeamId <> pt2.ProjectTeamId
                         AND pt.ProjectId = pt2.ProjectId
                         AND pt2.ResourceId = pt.ResourceId
                         AND pt.StartDate BETWEEN DATEADD(dd, 1, pt2.StartDate) AND DATEADD(dd, 1, pt2.FinishDate)
               )
               WHERE pt.ProjectId = @ProjectId;
        INSERT INTO #ProcessProjectTeam
        (ProjectId, 
         ResourceId, 
         FinishDate
        )
               SELECT DISTINCT 
                      pt.ProjectId, 
                      pt.ResourceId, 
                      pt.FinishDate
               FROM ProjectTeam pt WITH(NOLOCK)
                    INNER JOIN #Resources rr WITH(NOLOCK) ON pt.ResourceId = rr.ResourceId
                                                             AND pt.Deleted = 0
                                                             AND rr.ExemptFromResRequest = 0x0
                                                             AND rr.Valid = 0x1
                                                             AND NOT EXISTS
               (
                   SELECT TOP 1 1
                   FROM ProjectTeam pt2 WITH(NOLOCK)
                        INNER JOIN #Resources rr2 WITH(NOLOCK) ON pt2.ProjectId = pt.ProjectId
                                                                  AND pt2.ResourceId = rr2.ResourceId
                                                                  AND pt2.Deleted = 0
                                                                  AND rr2.ExemptFromResRequest = 0x0
                                                                  AND rr2.Valid = 0x1
                   WHERE pt.ProjectTeamId <> pt2.ProjectTeamId
                         AND pt.ProjectId = pt2.ProjectId
                         AND pt2.ResourceId = pt.ResourceId
                         AND pt.FinishDate BETWEEN DATEADD(dd, -1, pt2.StartDate) AND DATEADD(dd, -1, pt2.FinishDate)
               )
               WHERE pt.ProjectId = @ProjectId;
        UPDATE #ProcessProjectTeam
          SET 
              FinishDate = tt.FinishDate
        FROM #ProcessProjectTeam pt WITH(NOLOCK)
             INNER JOIN
        (
            SELECT ProjectId, 
                   ResourceId, 
                   FinishDate
            FROM #ProcessProjectTeam pt WITH(NOLOCK)
            WHERE pt.FinishDate IS NOT NULL
        ) tt ON pt.StartDate IS NOT NULL
                AND pt.ProjectId = tt.ProjectId
                AND pt.ResourceId = tt.ResourceId
                AND tt.FinishDate >= pt.StartDate
                AND NOT EXISTS
        (
            SELECT TOP 1 1
            FROM #ProcessProjectTeam pt2 WITH(NOLOCK)
            WHERE pt2.ProjectId = pt.ProjectId
                  AND pt2.ResourceId = pt.ResourceId
                  AND tt.FinishDate >= pt2.StartDate
                  AND pt2.StartDate > pt.StartDate
        );
        DELETE #ProcessProjectTeam
        WHERE StartDate IS NULL;
        UPDATE #Resources
          SET 
              Valid = 0
        FROM #Resources rr WITH(NOLOCK)
        WHERE rr.Valid = 0x1
              AND rr.ExemptFromResRequest = 0x0
              AND NOT EXISTS
        (
            SELECT TOP 1 1
            FROM #ProcessProjectTeam pt WITH(NOLOCK)
            WHERE pt.ProjectId = @ProjectId
                  AND pt.ResourceId = rr.ResourceId
                  AND pt.StartDate <= @Start
                  AND @Finish <= pt.FinishDate
        );
        UPDATE #Resources
          SET 
              Valid = 0x0
        FROM #Resources rr WITH(NOLOCK)
             CROSS APPLY
        (
            SELECT SUM(pt.DemandHours) DemandHours
            FROM ProjectTeam pt WITH(NOLOCK)
            WHERE pt.Deleted = 0x0
                  AND pt.ProjectId = @ProjectId
                  AND rr.ResourceId = pt.ResourceId
                  AND DATEDIFF(dd, pt.StartDate, @Finish) >= 0
                  AND DATEDIFF(dd, @Start, pt.FinishDate) >= 0
        ) tt
        WHERE rr.Valid = 0x1
              AND rr.ExemptFromResRequest = 0x0
              AND rr.Effort > tt.DemandHours;
END;
------------------------------ Calendar ---------------------------------------------------------------------
CREATE TABLE #Calendar
(ResourceAvailabilityId UNIQUEIDENTIFIER, 
 ResourceId             UNIQUEIDENTIFIER, 
 ActualWorkingDays      INT, 
 Effort                 NUMERIC(12, 5)
);

INSERT INTO #Calendar
(ResourceAvailabilityId, 
 ResourceId, 
 ActualWorkingDays, 
 Effort
)
       SELECT ra.AvailabilityId, 
              ra.ResourceId, 
              dbo.F_GetNumberOfWorkday
       (ra.ResourceId,
           CASE
               WHEN DATEDIFF(dd, ra.ResourceAvailabilityDate, @Start) > 0
               THEN @Start
               ELSE ra.ResourceAvailabilityDate
           END,
           CASE
               WHEN DATEDIFF(dd, ra.EndDate, @Finish) > 0
               THEN ra.EndDate
               ELSE @Finish
           END, 0x0, 0
       ),
              CASE
                  WHEN ra.FullDay = 0
                  THEN(CAST(DATEDIFF(ss, ra.StartTime, ra.endTime) AS DECIMAL) / 3600)
                  ELSE ra.ConversionToDay
              END
       FROM #Resources r WITH(NOLOCK)
            INNER JOIN ResourceAvailability ra WITH(NOLOCK) ON r.ResourceId = ra.ResourceId
                                                               AND ra.TaskId IS NULL
                                                               AND ra.NonWorkingDay = 0x0
                                                               AND DATEDIFF(dd, ra.ResourceAvailabilityDate, @Finish) >= 0
                                                               AND DATEDIFF(dd, @Start, ra.EndDate) >= 0
            INNER JOIN ScenarioCommittedStatus sc WITH(NOLOCK) ON CAST(ra.Flexible AS VARCHAR(1)) = sc.StatusCode
                                                                  AND sc.[Type] = 'CAL'
                                                                  AND sc.Committed = 0x1
       WHERE r.Valid = 0x1;

INSERT INTO #DemandEffort
(Type, 
 ResourceId, 
 Effort
)
       SELECT 'CAL', 
              c.ResourceId, 
              SUM(c.ACtualWorkingDays * c.Effort)
       FROM #Calendar c WITH(NOLOCK)
       GROUP BY c.ResourceId;

--------------------------------Projected  resources -------------------------------------------------------
CREATE TABLE #ProjectedResources
(EngagementId        UNIQUEIDENTIFIER, 
 ProjectedResourceId UNIQUEIDENTIFIER, 
 ID                  BIGINT DEFAULT 0, 
 ResourceId          UNIQUEIDENTIFIER
);

INSERT INTO #ProjectedResources
(EngagementId, 
 ProjectedResourceId, 
 ResourceId
)
       SELECT pr.EngagementId, 
              pr.ProjectedResourceId, 
              pr.ResourceId
       FROM #Resources r WITH(NOLOCK)
            INNER JOIN ProjectedResources pr WITH(NOLOCK) ON r.ResourceId = pr.ResourceId
                                                             AND ISNULL(pr.EstimatedHours, 0) <> 0
                                                             AND DATEDIFF(dd, pr.StartDate, @Finish) >= 0
                                                             AND DATEDIFF(dd, @Start, pr.FinishDate) >= 0
            INNER JOIN Engagement e WITH(NOLOCK) ON e.EngagementId = pr.EngagementId
            INNER JOIN ScenarioCommittedStatus s WITH(NOLOCK) ON e.EngagementStatus = s.StatusCode
                                                                 AND s.SoftBooked = PR.SoftBooked
                                                                 AND s.TYPE = 'ENG'
                                                                 AND s.Committed = 0x1
       WHERE r.Valid = 0x1;

UPDATE #ProjectedResources
  SET 
      ID = tt.ID
FROM #ProjectedResources pt WITH(NOLOCK)
     CROSS APPLY
(
    SELECT MAX(dp.Id) ID
    FROM DemandProjectedResources dp WITH(NOLOCK)
    WHERE dp.ProjectedResourceId = pt.ProjectedResourceId
) tt;

INSERT INTO #DemandEffort
(Type, 
 ResourceId, 
 Effort
)
       SELECT 'ENG', 
              pt.ResourceId, 
              SUM(pda.DemandHours)
       FROM #ProjectedResources pt WITH(NOLOCK)
            INNER JOIN ProjectedResourcesDailyDistribution pda WITH(NOLOCK) ON pt.ID = pda.ID
                                                                               AND pda.DemandDate BETWEEN @Start AND @Finish
       GROUP BY pt.ResourceId;

------------------------------Request Demand--------------------------------------------------------------------------------
CREATE TABLE #RequestDemand
(RequestId       UNIQUEIDENTIFIER, 
 RequestDemandId UNIQUEIDENTIFIER, 
 ID              BIGINT DEFAULT 0, 
 ResourceId      UNIQUEIDENTIFIER
);

INSERT INTO #RequestDemand
(RequestId, 
 RequestDemandId, 
 ResourceId
)
       SELECT rd.RequestId, 
              rd.RequestDemandId, 
              ISNULL(rd.ResourceId, @NULLID)
       FROM #Resources r WITH(NOLOCK)
            INNER JOIN RequestDemand rd WITH(NOLOCK) ON r.ResourceId = rd.ResourceId
                                                        AND ISNULL(rd.Effort, 0) <> 0
                                                        AND DATEDIFF(dd, rd.StartDate, @Finish) >= 0
                                                        AND DATEDIFF(dd, @Start, rd.EndDate) >= 0
            INNER JOIN Request re WITH(NOLOCK) ON re.RequestId = rd.RequestId
            INNER JOIN ScenarioCommittedStatus s WITH(NOLOCK) ON re.RequestStatus = s.StatusCode
                                                                 AND s.SoftBooked = rd.SoftBooked
                                                                 AND s.TYPE = 'REQ'
                                                                 AND s.SubType = re.RequestType
                                                                 AND s.Committed = 0x1
       WHERE r.Valid = 0x1;

UPDATE #RequestDemand
  SET 
      ID = tt.ID
FROM #RequestDemand pt WITH(NOLOCK)
     CROSS APPLY
(
    SELECT MAX(dp.Id) ID
    FROM DemandRequestItems dp WITH(NOLOCK)
    WHERE dp.RequestDemandId = pt.RequestDemandId
) tt;

INSERT INTO #DemandEffort
(Type, 
 ResourceId, 
 Effort
)
       SELECT 'REQ', 
              pt.ResourceId, 
              SUM(pda.DemandHours)
       FROM #RequestDemand pt WITH(NOLOCK)
            INNER JOIN RequestDemandDailyDistribution pda WITH(NOLOCK) ON pt.ID = pda.ID
                                                                          AND pda.DemandDate BETWEEN @Start AND @Finish
       GROUP BY pt.ResourceId;

------------------------------------Project team -----------------------------------------------
CREATE TABLE #ProjectTeam
(ProjectId     UNIQUEIDENTIFIER, 
 ProjectTeamId UNIQUEIDENTIFIER, 
 ID            BIGINT DEFAULT 0, 
 ResourceId    UNIQUEIDENTIFIER
);

INSERT INTO #ProjectTeam
(ProjectId, 
 ProjectTeamId, 
 ResourceId
)
       SELECT pt.ProjectId, 
              pt.ProjectTeamId, 
              ISNULL(pt.ResourceId, @NULLID)
       FROM #Resources r WITH(NOLOCK)
            INNER JOIN ProjectTeam pt WITH(NOLOCK) ON r.ResourceId = pt.ResourceId
                                                      AND pt.Deleted = 0x0
                                                      AND ISNULL(pt.DemandHours, 0) > 0
                                                      AND DATEDIFF(dd, pt.StartDate, @Finish) >= 0
                                                      AND DATEDIFF(dd, @Start, pt.FinishDate) >= 0
            INNER JOIN Project p WITH(NOLOCK) ON pt.projectId = p.ProjectId
                                                 AND p.Deleted = 0x0
            INNER JOIN Engagement e WITH(NOLOCK) ON e.EngagementId = p.EngagementId
                                                    AND e.AllowPRjResourceRequest = 0x1
            INNER JOIN ScenarioCommittedStatus s WITH(NOLOCK) ON s.TYPE = 'PRT'
                                                                 AND p.ProjectStatus = s.StatusCode
                                                                 AND s.SoftBooked = pt.SoftBooked
                                                                 AND s.Committed = 0x1
       WHERE r.Valid = 0x1;

UPDATE #ProjectTeam
  SET 
      ID = tt.ID
FROM #ProjectTeam pt WITH(NOLOCK)
     CROSS APPLY
(
    SELECT MAX(dp.Id) ID
    FROM DemandProjectTeams dp WITH(NOLOCK)
    WHERE dp.ProjectTeamId = pt.ProjectTeamId
) tt;

INSERT INTO #DemandEffort
(Type, 
 ResourceId, 
 Effort
)
       SELECT 'PRT', 
              pt.ResourceId, 
              SUM(pda.DemandHours)
       FROM #ProjectTeam pt WITH(NOLOCK)
            INNER JOIN ProjectTeamsDailyDistribution pda WITH(NOLOCK) ON pt.ID = pda.ID
                                                                         AND pt.ProjectId <> @ProjectId
                                                                         AND pda.DemandDate BETWEEN @Start AND @Finish
       GROUP BY pt.ResourceId;

INSERT INTO #DemandEffort
(Type, 
 ResourceId, 
 Effort
)
       SELECT 'PRT', 
              pt.ResourceId,
              CASE
                  WHEN SUM(pda.DemandHours) - rr.Effort > 0
                  THEN SUM(pda.DemandHours) - rr.Effort
                  ELSE 0
              END
       FROM #ProjectTeam pt WITH(NOLOCK)
            INNER JOIN #Resources rr WITH(NOLOCK) ON pt.ResourceId = rr.ResourceId
            INNER JOIN ProjectTeamsDailyDistribution pda WITH(NOLOCK) ON pt.ID = pda.ID
                                                                         AND pt.ProjectId = @ProjectId
                                                                         AND pda.DemandDate BETWEEN @Start AND @Finish
       GROUP BY pt.ResourceId, 
                rr.Effort; 
----------------------------------- Task assignments ------------------------------------------
CREATE TABLE #TaskAssignment
(ProjectId        UNIQUEIDENTIFIER, 
 TaskAssignmentId UNIQUEIDENTIFIER, 
 ID               BIGINT DEFAULT 0, 
 ResourceId       UNIQUEIDENTIFIER
);

INSERT INTO #TaskAssignment
(ProjectId, 
 TaskAssignmentId, 
 ResourceId
)
       SELECT p.ProjectId, 
              ta.TaskAssignmentId, 
              ta.ResourceId
       FROM #Resources r WITH(NOLOCK)
            INNER JOIN TaskAssignment ta WITH(NOLOCK) ON r.ResourceId = ta.ResourceId
                                                         AND ta.Deleted = 0x0
                                                         AND ta.PlannedHours > 0
                                                         AND DATEDIFF(dd, ta.PlannedStart, @Finish) >= 0
                                                         AND DATEDIFF(dd, @Start, ta.PlannedFinish) >= 0
                                                         AND ISNULL(ta.PercentComplete, 0) <> 100
            INNER JOIN Project p WITH(NOLOCK) ON p.ProjectId = ta.ProjectId
                                                 AND p.Deleted = 0
            INNER JOIN ScenarioCommittedStatus s WITH(NOLOCK) ON s.Type = 'PRJ'
                                                                 AND p.ProjectStatus = s.StatusCode
                                                                 AND s.SoftBooked = ta.SoftBooked
                                                                 AND s.Committed = 0x1
       WHERE r.Valid = 0x1
             AND p.ProjectId <> @ProjectId;

UPDATE #TaskAssignment
  SET 
      ID = tt.ID
FROM #TaskAssignment ta WITH(NOLOCK)
     CROSS APPLY
(
    SELECT MAX(di.Id) ID
    FROM DemandItems di WITH(NOLOCK)
    WHERE di.EntityId = ta.TaskAssignmentId
) tt;

INSERT INTO #DemandEffort
(Type, 
 ResourceId, 
 Effort
)
       SELECT 'PRJ', 
              ta.ResourceId, 
              SUM(da.DemandHours)
       FROM #TaskAssignment ta WITH(NOLOCK)
            INNER JOIN DailyDistribution da WITH(NOLOCK) ON ta.ID = da.ID
                                                            AND da.DemandDate BETWEEN @Start AND @Finish
       GROUP BY ta.ResourceId;

INSERT INTO #DemandEffort
(Type, 
 ResourceId, 
 Effort
)
       SELECT 'PRJ', 
              ta.ResourceId,
              CASE
                  WHEN @PNDUnit = 'H'
                  THEN SUM(da.Effort)
                  ELSE SUM(da.Effort * rr.ConversionToDay)
              END
       FROM #Resources rr WITH(NOLOCK)
            INNER JOIN [~TaskAssignment] ta WITH(NOLOCK) ON rr.ResourceId = ta.ResourceId
                                                            AND ta.UserAction <> 'D'
            INNER JOIN [~Tasks] t WITH(NOLOCK) ON ta.TaskId = t.TaskId
                                                  AND t.UserAction <> 'D'
            INNER JOIN Project p WITH(NOLOCK) ON p.ProjectId = @ProjectId
                                                 AND p.Deleted = 0
            INNER JOIN ScenarioCommittedStatus s WITH(NOLOCK) ON s.Type = 'PRJ'
                                                                 AND p.ProjectStatus = s.StatusCode
                                                                 AND s.SoftBooked = ta.SoftBooked
            --   AND s.Committed = 0x1
            INNER JOIN [~DailyDistribution] da WITH(NOLOCK) ON ta.TaskAssignmentId = da.TaskAssignmentId
                                                               AND da.DemandDate BETWEEN @Start AND @Finish
       WHERE rr.Valid = 0x1
       GROUP BY ta.ResourceId;

---------------------------------Services------------------------------------------------------
CREATE TABLE #Services
(OpportunityId UNIQUEIDENTIFIER, 
 ServiceId     UNIQUEIDENTIFIER, 
 ID            BIGINT DEFAULT 0, 
 ResourceId    UNIQUEIDENTIFIER
);

INSERT INTO #Services
(OpportunityId, 
 ServiceId, 
 ResourceId
)
       SELECT os.OpportunityId, 
              os.ServicesId, 
              os.ResourceId
       FROM #Resources r WITH(NOLOCK)
            INNER JOIN OpportunityServices os WITH(NOLOCK) ON r.ResourceId = os.ResourceId
                                                              AND DATEDIFF(dd, os.StartDate, @Finish) >= 0
                                                              AND DATEDIFF(dd, @Start, os.EndDate) >= 0
            INNER JOIN Opportunity o WITH(NOLOCK) ON os.OpportunityId = o.OpportunityId
                                                     AND o.Deleted = 0x0
            INNER JOIN ScenarioCommittedStatus s WITH(NOLOCK) ON s.[Type] = 'OPP'
                                                                 AND CAST(o.STATUS AS VARCHAR(38)) = s.StatusCode
                                                                 AND s.Committed = 0x1
       WHERE r.Valid = 0x1;

UPDATE #Services
  SET 
      ID = tt.ID
FROM #Services s WITH(NOLOCK)
     CROSS APPLY
(
    SELECT MAX(ds.Id) ID
    FROM DemandServices ds WITH(NOLOCK)
    WHERE ds.ServiceId = s.ServiceId
) tt;

INSERT INTO #DemandEffort
(Type, 
 ResourceId, 
 Effort
)
       SELECT 'OOP', 
              s.ResourceId, 
              SUM(sda.DemandHours)
       FROM #Services s WITH(NOLOCK)
            INNER JOIN ServicesDailyDistribution sda WITH(NOLOCK) ON s.ID = sda.ID
                                                                     AND sda.DemandDate BETWEEN @Start AND @Finish
       GROUP BY s.ResourceId;

UPDATE #Resources
  SET 
      HoursPerDay = ft.HoursPerday
FROM #Resources rr WITH(NOLOCK)
     CROSS APPLY FT_GetResourceCapacityPerDay(rr.ResourceId, 0x1) ft
WHERE rr.Valid = 0x1;

UPDATE #Resources
  SET 
      AvailableEffort = rr.HoursPerDay * rr.NumberWorkDays * (rr.PercentAvailableWork / 100) - (ISNULL(tt.Effort, 0) + ISNULL(rr.Effort, 0))
FROM #Resources rr WITH(NOLOCK)
     OUTER APPLY
(
    SELECT SUM(de.Effort) Effort
    FROM #DemandEffort de WITH(NOLOCK)
    WHERE de.ResourceId = rr.ResourceId
) tt
WHERE rr.Valid = 0x1;

UPDATE #Resources
  SET 
      Valid = 0x0
WHERE Valid = 0x1
      AND AvailableEffort < 0;

IF @PNDUnit = 'D'
    BEGIN
        UPDATE #Resources
          SET 
              AvailableEffort = CASE
                                    WHEN ConversionToDay > 0
                                    THEN AvailableEffort / ConversionToDay
                                    ELSE 0
                                END
        WHERE Valid = 0x1;
END;

IF @PNDUnit = 'F'
    BEGIN
        UPDATE #Resources
          SET 
              AvailableEffort = CASE
                                    WHEN ConversionToDay > 0
                                         AND NumberWorkDays > 0
                                    THEN AvailableEffort / (ConversionToDay * NumberWorkDays)
                                    ELSE 0
                                END
        WHERE Valid = 0x1;
END;

EXEC CalculateResourcesMargin 
     @ResourceId, 
     @ProjectId, 
     @BillingRoleId, 
     @Start, 
     @Finish,
     @Billable,
     @CostRateToUse OUTPUT;

IF @Billable = 0x1
BEGIN
    UPDATE #Resources
      SET 
          Selected = 0x1
    FROM #Resources rr
         CROSS APPLY
    (
        SELECT TOP (@ResourceCount) ResourceId
        FROM #Resources rr
        WHERE rr.Valid = 0x1
        ORDER BY ISNULL(rr.Margin, -@MaxMargin) DESC,
                 rr.AvailableEffort DESC
    ) tt
    WHERE rr.Valid = 0x1
          AND tt.ResourceId = rr.ResourceId;

    SELECT ResourceId, 
           ResourceName, 
           AvailableEffort, 
           FunctionId, 
           FunctionName, 
           CASE WHEN @CostRateToUse = 0x1 AND @ViewCost = 0x0
                THEN NULL
                ELSE Margin
           END Margin
    FROM #Resources rr
    WHERE rr.Selected = 0x1
    ORDER BY ISNULL(rr.Margin, -@MaxMargin) DESC, 
             rr.AvailableEffort DESC;
END
ELSE
BEGIN
    UPDATE #Resources
      SET 
          Selected = 0x1
    FROM #Resources rr
         CROSS APPLY
    (
        SELECT TOP (@ResourceCount) ResourceId
        FROM #Resources rr
        WHERE rr.Valid = 0x1
        ORDER BY ISNULL(rr.Margin, @MaxMargin) ASC,
                 rr.AvailableEffort DESC
    ) tt
    WHERE rr.Valid = 0x1
          AND tt.ResourceId = rr.ResourceId;

    SELECT ResourceId, 
           ResourceName, 
           AvailableEffort, 
           FunctionId, 
           FunctionName, 
           CASE WHEN @CostRateToUse = 0x1 AND @ViewCost = 0x0
                THEN NULL
                ELSE Margin
           END Margin
    FROM #Resources rr
    WHERE rr.Selected = 0x1
    ORDER BY ISNULL(rr.Margin, @MaxMargin) ASC, 
             rr.AvailableEffort DESC;
END

---skill 
SELECT rr.ResourceId, 
       rs.SkillCategoryCode AS SkillCategoryId, 
       sc.[Name] AS SkillCategoryName, 
       rs.SkillCode AS SkillId, 
       sk.[Name] AS SkillName
FROM #Resources rr WITH(NOLOCK)
     INNER JOIN ResourceSkill rs WITH(NOLOCK) ON rs.ResourceId = rr.ResourceId
     INNER JOIN SkillCategory sc WITH(NOLOCK) ON rs.SkillCategoryCode = sc.Code
     INNER JOIN Skill sk WITH(NOLOCK) ON rs.SkillCode = sk.SkillCode
WHERE rr.Selected = 0x1
      AND sc.Deleted = 0x0
      AND sk.Deleted = 0x0
ORDER BY sc.[Name], 
         sk.[Name];

----competency
SELECT rr.ResourceId, 
       sc.SkillCategoryCode AS SkillCategoryId, 
       sc.SkillCode AS SkillId, 
       sc.[Name] AS CompetencyName, 
       rc.CompetencyCode AS CompetencyId, 
       rc.YearsExperience, 
       rc.lastUsed
FROM #Resources rr WITH(NOLOCK)
     INNER JOIN ResourceCompetency rc WITH(NOLOCK) ON rr.ResourceId = rc.ResourceId
     INNER JOIN SkillCompetency sc WITH(NOLOCK) ON rc.CompetencyCode = sc.Code
                                                   AND rc.SkillCode = sc.SkillCode
                                                   AND rc.SkillCategoryCode = sc.SkillCategoryCode
WHERE rr.Selected = 0x1
      AND sc.Deleted = 0x0
ORDER BY sc.SkillCategoryCode, 
         sc.SkillCode, 
         sc.[Name];

DROP TABLE #Resources;
DROP TABLE #ProcessProjectTeam;
DROP TABLE #SkillCompetency;
DROP TABLE #SkillCategory;
DROP TABLE #Skill;
DROP TABLE #RequestRestrictions;
DROP TABLE #Calendar;
DROP TABLE #Services;
DROP TABLE #ProjectedResources;
DROP TABLE #RequestDemand;
DROP TABLE #ProjectTeam;
DROP TABLE #TaskAssignment;
DROP TABLE #DemandEffort;
";

        /// <summary>
        /// Each suggestion's AvailableEffort is capacity minus booked demand minus the requested
        /// effort. Capacity is HoursPerDay × working days in Start..Finish that are not non-working
        /// for the resource × PercentAvailableWork/100. Demand sums calendar, projected-resource,
        /// request, project-team, task-assignment and service hours in that window. Example: 8
        /// h/day, 10 days at 100% gives 80; demand of 30 and a requested 2.5 days (20 at
        /// ConversionToDay 8, unit 'D') leave 30, which is shown as 30/8 = 3.75. A resource below
        /// zero is dropped. For unit 'F' the result is divided by ConversionToDay × working days,
        /// and is 0 when either is 0.
        /// </summary>
        public async Task<IEnumerable<ResourceSuggestionDTO>> GetResourceSuggestionAsync(
            ResourceSuggestionFiterModel resourceSuggestion, IExecutionContext executionContext)
        {
            // Checked before any connection is opened, so a missing context fails without touching
            // the database.
            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }

            // Only a starting value; the first result set replaces it once the reader runs.
            IEnumerable<ResourceSuggestionDTO> results = new List<ResourceSuggestionDTO>();
            // All reads, including the nested result sets, happen inside this block, because the
            // connection is disposed when it ends.
            using (IDbConnection connection = ConnectionFactory.GetConnection())
            {
                // Values the script reads by name. Effort is the requested work in the project's
                // unit, and it is added to each candidate's demand. Start and Finish bound the
                // working-day count and every demand window. FunctionId, when not null, keeps only
                // resources linked to it in ResourceFunction. TaskId excludes current assignees
                // and supplies the Billable flag that picks the ranking direction. ResourceId
                // drives the workgroup access check and the margin procedure. ViewCost is true
                // when Features contains "VC"; when false, Margin is returned as null whenever the
                // margin procedure sets @CostRateToUse.
                var param = new
                {
                    BillingRoleId = resourceSuggestion.BillingRoleId,
                    Effort = resourceSuggestion.Effort,
                    Finish = resourceSuggestion.Finish,
                    FunctionId = resourceSuggestion.FunctionId,
                    ResourceId = executionContext.ResourceId,
                    Start = resourceSuggestion.Start,
                    TaskId = resourceSuggestion.TaskId,
                    ViewCost = executionContext.Features.Contains("VC"),
                };

                // One DynamicParameters instance is shared. The anonymous object's values go in
                // first, and BuildCodeInserts appends one parameter per code, so the generated
                // INSERT text and its values stay in step.
                var parameters = new DynamicParameters(param);

                // {0} receives the competency inserts, {1} the skill category inserts and {2} the
                // skill inserts, each placed right after its CREATE TABLE. The prefixes differ, so
                // names such as Competency0, SkillCategory0 and Skill0 cannot collide. An empty
                // list yields an empty string and leaves its table empty. When all three lists are
                // empty, the skills filter is skipped entirely. When any list has codes, a
                // resource survives if it matches at least one code in any of the three tables; it
                // does not need to match all of them.
                var query = string.Format(ResourceSuggestionQuery,
                    BuildCodeInserts("#SkillCompetency", "Competency", resourceSuggestion.Competencies, parameters),
                    BuildCodeInserts("#SkillCategory", "SkillCategory", resourceSuggestion.SkillCategories, parameters),
                    BuildCodeInserts("#Skill", "Skill", resourceSuggestion.Skills, parameters));

                // ParseQueryForTempDb gets the caller's ResourceId, the filter's ProjectId and
                // true, and its output is what runs. The script itself reads @ProjectId from
                // [~PPWSettings]. When the engagement's billing office restricts task assignments,
                // further filters apply to resources not exempt from resource requests. They are
                // all dropped if task requests are allowed. If project requests are allowed, each
                // must have team periods on the project that cover Start..Finish and team demand
                // hours at least equal to the requested effort. Rows touching day to day are
                // merged first, so days 1–10 and 11–20 count as 1–20. Otherwise, unless an
                // override applies, each must be a projected resource on the engagement.
                using (var reader = await connection.QueryMultipleAsync(query.ParseQueryForTempDb
                    (executionContext.ResourceId, resourceSuggestion.ProjectId, true), parameters).ConfigureAwait(false))
                {
                    // First result set: at most six rows (@ResourceCount), already in rank order.
                    // For a billable task, Margin sorts descending; otherwise it sorts ascending.
                    // A null Margin is replaced by the opposite extreme of @MaxMargin, so it
                    // always sorts last. Ties go to the higher AvailableEffort. Example: billable
                    // margins 40, null and 55 come back as 55, 40, null.
                    results = reader.Read<ResourceSuggestionDTO>().ToList();

                    // Second result set: skill category and skill ids and names for the selected
                    // resources, without deleted categories or skills, ordered by category name
                    // and then skill name. The per-resource grouping below keeps that order,
                    // because Where preserves sequence.
                    var skills = reader.Read<ResourceSkillDTO>().ToList();

                    // The competency set is read only when at least one skill row came back. When
                    // none did, the third result set stays unread and Skills is never assigned on
                    // the results.
                    if (skills.Any())
                    {
                        // Third result set: competency rows with years of experience and last use,
                        // joined to SkillCompetency on code, skill and category, and ordered by
                        // category, skill and name.
                        var competencies = reader.Read<CompetencyDTO>().ToList();

                        // With no competency rows, each skill keeps whatever Competencies value it
                        // was created with.
                        if (competencies.Any())
                        {
                            // The lambda mutates and returns the same objects. ToList forces the
                            // assignments to happen now; without it, they would run only on later
                            // enumeration, and again on every enumeration.
                            skills = skills.Select(x =>
                            {
                                // A competency belongs to a skill only when resource, category and
                                // skill ids all match, mirroring the three-column join in the
                                // script. The whole competency list is scanned for every skill, so
                                // the work grows with skills × competencies.
                                x.Competencies = competencies.Where(y =>
                                    y.ResourceId == x.ResourceId &&
                                    y.SkillCategoryId == x.SkillCategoryId &&
                                    y.SkillId == x.SkillId).ToList();
                                // Returns the same instance, so the skill objects are updated in
                                // place, not copied.
                                return x;
                            }).ToList();
                        }

                        // Each suggestion receives the skills whose ResourceId equals its own. A
                        // suggestion with no skill rows gets an empty list, not null, because
                        // Where followed by ToList always yields a list.
                        results = results.Select(r =>
                        {
                            r.Skills = skills.Where(s => s.ResourceId == r.ResourceId).ToList();
                            return r;
                        }).ToList();
                    }
                }
            }

            // ToList always builds a new List from the current results before returning.
            return results.ToList();
        }

        private static string BuildCodeInserts<T>(string tableName, string parameterPrefix, IEnumerable<T> codes, DynamicParameters parameters)
        {
            // Collects the statements in input order, so the parameter index and the statement
            // order match.
            var statements = new List<string>();
            // Starts at 0 for each call; the distinct prefixes are what keep names unique across
            // the three calls that share one parameter set.
            var index = 0;
            // A null sequence throws here, since foreach needs an enumerable.
            foreach (var code in codes)
            {
                // Post-increment: the first code gets index 0, and index is 1 afterwards.
                var name = parameterPrefix + index++;
                // Added without the @ sign; Dapper matches it to @name in the statement text.
                parameters.Add(name, code);
                // tableName is interpolated directly into SQL text, so it must be a valid table
                // name.
                statements.Add($"INSERT INTO {tableName}(Code) VALUES (@{name})");
            }

            // Joins with newlines and no semicolons. Each INSERT ... VALUES is a complete
            // statement, and T-SQL accepts them one per line.
            return string.Join(Environment.NewLine, statements);
        }
    }
}
