/*
 * Builds a one-row planning summary for a project: earliest planned start, latest planned finish,
 * summed planned, actual and forecast effort, and a second start and finish window named OutSide.
 * Get sends one multi-statement SQL batch through Dapper, and the batch fills a table variable and
 * returns its contents. The tables that feed the totals depend on the working tables. If no row in
 * [~Tasks] or [~TaskAssignment] has a non-empty UserAction, only the saved Project, Tasks and
 * TaskAssignment rows are used. Otherwise working rows are merged with saved rows that are absent
 * from the working tables, plus sub projects.
 */
using Albezo.BusinessServices.WebEntities.ProjectSummary;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using Dapper;


namespace Albezo.BusinessServices.Repositories.ProjectSummary
{
    /// <summary>
    /// In the merged case, saved Tasks rows whose Draft equals Deleted, and their assignments,
    /// count only when the same TaskId or TaskAssignmentId is absent from the working tables. Sub
    /// projects are undeleted Project rows whose OBS is LIKE this project's OBS followed by '.t%',
    /// and there are none when that OBS is NULL. They always add actual and rollup remaining
    /// effort, but add planned dates and effort only when IncludePlannedInRollup is 1. If the
    /// merged start or finish is still NULL afterwards, both are overwritten with the project's own
    /// planned dates.
    /// </summary>
    public class ProjectSummaryRepository : IProjectSummaryRepository
    {
        #region Public Methods
        /// <summary>
        /// When the batch succeeds, the list holds exactly one DTO. Each branch inserts a SELECT of
        /// MIN, MAX and SUM without GROUP BY, which yields one row even when nothing matches, and
        /// every column is NULL for an unknown ProjectId. MIN and MAX skip NULL dates and SUM skips
        /// NULL efforts. Rows that bring effort with NULL dates, such as assignments of open tasks,
        /// therefore change the totals without moving the date window.
        /// </summary>
        public IEnumerable<ProjectSummaryDTO> Get(ProjectSummaryArgs args)
        {
            // Checked first because the anonymous parameter object below reads ProjectId,
            // ResourceId and ViewId from args.
            args.ArgumentIsNotNull(nameof(args));
            #region Parameters
            // Dapper binds these members by name to the @-parameters of the batch. ViewId selects
            // TblView.Entity, which shapes the OutSide window computed after either branch. Sub
            // projects (only with IncludePlannedInRollup 1) and saved tasks absent from [~Tasks]
            // always count. When the entity is 'Task', working tasks with Filtered = 0x0 are
            // added. When it is 'TaskAssignment', open or assignment-less non-summary tasks are
            // added, plus closed tasks' assignments with Filtered = 0x0. Any other entity adds no
            // working rows. Both bounds are written only when both are non-null.
            var parameters = new
            {
                args.ProjectId,
                args.ResourceId,
                args.ViewId
            };
            #endregion
            #region Query
            // Effort is read in the unit named by [~PPWSettings].PNDUnit: 'H' takes the Hours
            // columns, 'D' the Days columns, and any other value, NULL included, the Fte columns.
            // With 'D', the project row gives PlannedDays, ActualDays and RollupRemainingDays. The
            // merged branch runs once any working row has a UserAction that is neither empty nor
            // NULL. In both branches a task counts only if no other qualifying task has a WBS
            // starting with its WBS plus '.', and only if it is open or has no assignments; a
            // closed task's assignments supply its dates and planned effort instead.
            const string query = @"
DECLARE @OBS VARCHAR(MAX), @ViewEntity VARCHAR(510), @Task VARCHAR(4)= 'Task', @TaskAssignment VARCHAR(14)= 'TaskAssignment', @IncludePlannedInRollup BIT, @PNDUnit CHAR(1);
DECLARE @ProjectSummaryInfo TABLE
(PlannedStart         DATE,
 PlannedFinish        DATE,
 PlannedStartOutSide  DATE,
 PlannedFinishOutSide DATE,
 PlannedEffort        NUMERIC(12, 5),
 ForecastEffort       NUMERIC(12, 5),
 ActualEffort         NUMERIC(12, 5)
);
SELECT @ViewEntity = [Entity]
FROM TblView WITH (NOLOCK)
WHERE ViewId = @ViewId;
SELECT @PNDUnit = PNDUnit
FROM [~PPWSettings] WITH (NOLOCK);
SELECT @OBS = p.OBS,
       @IncludePlannedInRollup = p.IncludePlannedInRollup
FROM Project p WITH (NOLOCK)
WHERE P.ProjectId = @ProjectId
      AND p.Deleted = 0x0;
IF NOT EXISTS
(
    SELECT TOP 1 1
    FROM [~Tasks] WITH (NOLOCK)
    WHERE UserAction <> ''
    UNION ALL
    SELECT TOP 1 1
    FROM [~TaskAssignment] WITH (NOLOCK)
    WHERE UserAction <> ''
)
    BEGIN
        INSERT INTO @ProjectSummaryInfo
        (PlannedStart,
         PlannedFinish,
         PLannedEffort,
         ActualEffort,
         ForecastEffort
        )
               SELECT MIN(t.PlannedStart),
                      MAX(t.PlannedFinish),
                      SUM(t.PLannedEffort),
                      SUM(t.ActualEffort),
                      SUM(t.ForecastEffort)
               FROM
               (
                   --project rollup data 
                   SELECT p.PlannedStart,
                          p.PlannedFinish,
                          CASE @PNDUnit
                              WHEN 'H'
                              THEN p.PlannedHours
                              WHEN 'D'
                              THEN p.PlannedDays
                              ELSE p.PlannedFte
                          END PLannedEffort,
                          CASE @PNDUnit
                              WHEN 'H'
                              THEN p.ActualHours
                              WHEN 'D'
                              THEN p.ActualDays
                              ELSE p.ActualFte
                          END ActualEffort,
                          CASE @PNDUnit
                              WHEN 'H'
                              THEN p.RollupRemainingHours
                              WHEN 'D'
                              THEN p.RollupRemainingDays
                              ELSE p.RollupRemainingFte
                          END ForecastEffort
                   FROM Project p WITH (NOLOCK)
                   WHERE p.ProjectId = @ProjectId
                   UNION ALL 
                   -- draft tasks
                   SELECT t.PlannedStart,
                          t.PlannedFinish,
                          CASE @PNDUnit
                              WHEN 'H'
                              THEN t.PlannedHours
                              WHEN 'D'
                              THEN t.PlannedDays
                              ELSE t.PlannedFte
                          END PLannedEffort,
                          0 ActualEffort,
                          0 ForecastEffort
                   FROM Tasks t WITH (NOLOCK)
                   WHERE t.ProjectId = @ProjectId
                         AND t.Draft = 0x1
                         AND NOT EXISTS
                   (
                       SELECT TOP 1 1
                       FROM Tasks t2 WITH (NOLOCK)
                       WHERE t2.ProjectId = @ProjectId
                             AND t2.Deleted = t2.Draft
                             AND t2.WBS LIKE t.WBS+'.%'
                   )
                         AND (t.OpenTask = 0x1
                              OR NOT EXISTS
                             (
                                 SELECT TOP 1 1
                                 FROM TaskAssignment ta WITH (NOLOCK)
                                 WHERE ta.Taskid = t.TaskId
                             ))
                   UNION ALL
                   -- draft assignmnents from summary tasks
                   SELECT CASE
                              WHEN t.OpenTask = 0x0
                              THEN ta.PlannedStart
                              ELSE NULL
                          END,
                          CASE
                              WHEN t.OpenTask = 0x0
                              THEN ta.PlannedFinish
                              ELSE NULL
                          END,
                          CASE
                              WHEN t.OpenTask = 0x0
                              THEN CASE @PNDUnit
                                       WHEN 'H'
                                       THEN ta.PlannedHours
                                       WHEN 'D'
                                       THEN ta.PlannedDays
                                       ELSE ta.PlannedFte
                                   END
                              ELSE 0
                          END,
                          0 ActualEffort,
                          CASE @PNDUnit
                              WHEN 'H'
                              THEN ta.RemainingHours
                              WHEN 'D'
                              THEN ta.RemainingDays
                              ELSE ta.RemainingFte
                          END ForecastEffort
                   FROM TaskAssignment ta WITH (NOLOCK)
                        INNER JOIN Tasks t WITH (NOLOCK) ON t.TaskId = ta.TaskId
                                                            AND t.Draft = 0x1
                   WHERE ta.ProjectId = @ProjectId
               ) t;
    END;
ELSE
    BEGIN
        INSERT INTO @ProjectSummaryInfo
        (PlannedStart,
         PlannedFinish,
         PLannedEffort,
         ActualEffort,
         ForecastEffort
        )
               SELECT MIN(t.PlannedStart),
                      MAX(t.PLannedFinish),
                      SUM(t.PlannedEffort),
                      SUM(t.ActualEffort),
                      SUM(t.ForecastEffort)
               FROM
               (
                   -- project rollup data 
                   SELECT NULL PlannedStart,
                          NULL PlannedFinish,
                          0 PlannedEffort,
                          CASE @PNDUnit
                              WHEN 'H'
                              THEN p.ActualHours
                              WHEN 'D'
                              THEN p.ActualDays
                              ELSE p.ActualFte
                          END ActualEffort,
                          0 ForecastEffort
                   FROM Project p WITH (NOLOCK)
                   WHERE p.ProjectId = @ProjectId
                   UNION ALL 

                   -- tasks in PPW
                   SELECT t.PlannedStart,
                          t.PlannedFinish,
                          t.PlannedEffort,
                          0 ActualEffort,
                          0 ForecastEffort
                   FROM [~Tasks] t WITH (NOLOCK)
                   WHERE t.UserAction <> 'D'
                         AND NOT EXISTS
                   (
                       SELECT TOP 1 1
                       FROM [~Tasks] t2 WITH (NOLOCK)
                       WHERE t2.UserAction <> 'D'
                             AND t2.WBS LIKE t.WBS+'.%'
                   )
                         AND (t.[Open] = 0x1
                              OR NOT EXISTS
                             (
                                 SELECT TOP 1 1
                                 FROM [~TaskAssignment] ta WITH (NOLOCK)
                                 WHERE ta.UserAction <> 'D'
                                       AND ta.Taskid = t.TaskId
                             ))
                   UNION ALL 
                   -- assignment in PPW
                   SELECT CASE
                              WHEN t.[Open] = 0x0
                              THEN ta.PlannedStart
                              ELSE NULL
                          END,
                          CASE
                              WHEN t.[Open] = 0x0
                              THEN ta.PlannedFinish
                              ELSE NULL
                          END,
                          CASE
                              WHEN t.[Open] = 0x0
                              THEN ta.PlannedEffort
                              ELSE 0
                          END,
                          0 ActualEffort,
                          ta.RemainEffort
                   FROM [~TaskAssignment] ta WITH (NOLOCK)
                        INNER JOIN [~Tasks] t WITH (NOLOCK) ON ta.Taskid = t.TaskId
                                                               AND ta.UserAction <> 'D'
                                                               AND t.UserAction <> 'D'
                   UNION ALL
                   --  tasks out side PPW
                   SELECT t.PlannedStart,
                          t.PlannedFinish,
                          CASE @PNDUnit
                              WHEN 'H'
                              THEN t.PlannedHours
                              WHEN 'D'
                              THEN t.PlannedDays
                              ELSE t.PlannedFte
                          END PLannedEffort,
                          0 ActualEffort,
                          0 ForecastEffort
                   FROM Tasks t WITH (NOLOCK)
                   WHERE t.ProjectId = @ProjectId
                         AND t.Draft = t.Deleted
                         AND NOT EXISTS
                   (
                       SELECT TOP 1 1
                       FROM Tasks t2 WITH (NOLOCK)
                       WHERE t2.ProjectId = @ProjectId
                             AND t2.Deleted = t2.Draft
                             AND t2.WBS LIKE t.WBS+'.%'
                   )
                         AND (t.OpenTask = 0x1
                              OR NOT EXISTS
                             (
                                 SELECT TOP 1 1
                                 FROM TaskAssignment ta WITH (NOLOCK)
                                 WHERE ta.Taskid = t.TaskId
                                       AND ta.Deleted = t.Deleted
                             ))
                         AND NOT EXISTS
                   (
                       SELECT TOP 1 1
                       FROM [~Tasks] t2 WITH (NOLOCK)
                       WHERE t.Taskid = t2.Taskid
                   )
                   UNION ALL
                   --  assignmnents outside PPW
                   SELECT CASE
                              WHEN t.OpenTask = 0x0
                              THEN ta.PlannedStart
                              ELSE NULL
                          END,
                          CASE
                              WHEN t.OpenTask = 0x0
                              THEN ta.PlannedFinish
                              ELSE NULL
                          END,
                          CASE
                              WHEN t.OpenTask = 0x0
                              THEN CASE @PNDUnit
                                       WHEN 'H'
                                       THEN ta.PlannedHours
                                       WHEN 'D'
                                       THEN ta.PlannedDays
                                       ELSE ta.PlannedFte
                                   END
                              ELSE 0
                          END PlannedEffort,
                          0 ActualEffort,
                          CASE @PNDUnit
                              WHEN 'H'
                              THEN ta.RemainingHours
                              WHEN 'D'
                              THEN ta.RemainingDays
                              ELSE ta.RemainingFte
                          END ForecastEffort
                   FROM TaskAssignment ta WITH (NOLOCK)
                        INNER JOIN Tasks t WITH (NOLOCK) ON t.TaskId = ta.TaskId
                                                            AND t.Draft = t.Deleted
                                                            AND ta.Deleted = t.Deleted
                   WHERE ta.ProjectId = @ProjectId
                         AND NOT EXISTS
                   (
                       SELECT TOP 1 1
                       FROM [~TaskAssignment] ta2 WITH (NOLOCK)
                       WHERE ta.TaskAssignmentId = ta2.TaskAssignmentId
                   )
                   UNION ALL 
                   -- sub projects 
                   SELECT CASE
                              WHEN @IncludePlannedInRollup = 0x1
                              THEN p.PlannedStart
                              ELSE NULL
                          END,
                          CASE
                              WHEN @IncludePlannedInRollup = 0x1
                              THEN p.PlannedFinish
                              ELSE NULL
                          END,
                          CASE
                              WHEN @IncludePlannedInRollup = 0x1
                              THEN CASE @PNDUnit
                                       WHEN 'H'
                                       THEN p.PlannedHours
                                       WHEN 'D'
                                       THEN p.PlannedDays
                                       ELSE p.PlannedFte
                                   END
                              ELSE 0
                          END PLannedEffort,
                          CASE @PNDUnit
                              WHEN 'H'
                              THEN p.ActualHours
                              WHEN 'D'
                              THEN p.ActualDays
                              ELSE p.ActualFte
                          END ActualEffort,
                          CASE @PNDUnit
                              WHEN 'H'
                              THEN p.RollupRemainingHours
                              WHEN 'D'
                              THEN p.RollupRemainingDays
                              ELSE p.RollupRemainingFte
                          END ForecastEffort
                   FROM Project p WITH (NOLOCK)
                   WHERE @OBS IS NOT NULL
                         AND p.OBS LIKE @OBS+'.t%'
                         AND p.deleted = 0x0
               ) t;
        UPDATE @ProjectSummaryInfo
          SET
              PlannedStart = p.PlannedStart,
              PlannedFinish = p.PlannedFinish
        FROM @ProjectSummaryInfo po
             INNER JOIN Project p WITH (NOLOCK) ON p.ProjectId = @ProjectId
                                                   AND (po.PlannedStart IS NULL
                                                        OR po.PlannedFinish IS NULL);
    END;
UPDATE @ProjectSummaryInfo
  SET
      PlannedStartOutSide = t.MINPlannedStart,
      PlannedFinishOutSide = t.MAXPlannedFinish
FROM
(
    SELECT MIN(tt.PlannedStart) MINPlannedStart,
           MAX(tt.PlannedFinish) MAXPlannedFinish
    FROM
    ( 
        --- sub project data 
        SELECT p.PlannedStart,
               p.PlannedFinish
        FROM Project p WITH (NOLOCK)
        WHERE @OBS IS NOT NULL
              AND @IncludePlannedInRollup = 0x1
              AND p.OBS LIKE @OBS+'.t%'
              AND p.deleted = 0x0
        UNION ALL 
        -- task outside ppw
        SELECT t.PlannedStart,
               t.PlannedFinish
        FROM Tasks t WITH (NOLOCK)
        WHERE t.ProjectId = @ProjectId
              AND t.Draft = t.Deleted
              AND NOT EXISTS
        (
            SELECT TOP 1 1
            FROM [~Tasks] tt WITH (NOLOCK)
            WHERE t.TaskId = tt.Taskid
        )
        UNION ALL 
        -- filtered out tasks
        SELECT t.PlannedStart,
               t.PlannedFinish
        FROM [~Tasks] t WITH (NOLOCK)
        WHERE t.UserAction <> 'D'
              AND @ViewEntity = @Task
              AND t.Filtered = 0x0
        UNION ALL
        SELECT t.PlannedStart,
               t.PlannedFinish
        FROM [~Tasks] t WITH (NOLOCK)
        WHERE t.UserAction <> 'D'
              AND @ViewEntity = @TaskAssignment
              AND t.IsSummaryTask = 0x0
              AND (t.[Open] = 0x1
                   OR NOT EXISTS
                  (
                      SELECT TOP 1 1
                      FROM [~TaskAssignment] ta WITH (NOLOCK)
                      WHERE t.TaskId = ta.TaskId
                            AND ta.UserAction <> 'D'
                  ))
        UNION ALL 
        -- filtered out assignments 
        SELECT ta.PlannedStart,
               ta.PlannedFinish
        FROM [~TaskAssignment] ta WITH (NOLOCK)
             INNER JOIN [~Tasks] t WITH (NOLOCK) ON t.TaskId = ta.TaskId
                                                    AND t.UserAction <> 'D'
                                                    AND t.[Open] = 0x0
        WHERE ta.UserAction <> 'D'
              AND @ViewEntity = @TaskAssignment
              AND ta.Filtered = 0x0
    ) tt
) t
WHERE t.MINPlannedStart IS NOT NULL
      AND t.MAXPlannedFinish IS NOT NULL;
SELECT PlannedStart,
       PlannedFinish,
       PlannedStartOutSide,
       PlannedFinishOutSide,
       PlannedEffort,
       ForecastEffort,
       ActualEffort
FROM @ProjectSummaryInfo;";
            #endregion
            // In the first branch, actual effort comes only from the project row. Forecast is the
            // project's rollup remaining plus the remaining effort of assignments on draft tasks.
            // Planned values add only Draft = 0x1 tasks and their assignments to the project's own
            // figures. Every table is read WITH (NOLOCK), so totals may include uncommitted
            // changes. The connection comes from the static ConnectionFactory and is disposed when
            // this block ends, and ToList builds the list before that happens.
            using (var db = ConnectionFactory.GetConnection())
            {
                // The SQL constant is first passed to ParseQueryForTempDb with the resource id,
                // the project id and true, and the text it returns is what executes. A
                // commandTimeout of 0 removes the client-side time limit, so a slow batch keeps
                // waiting instead of timing out. Merged-branch example: project actual 4, an open
                // leaf task planned 8 with an assignment remaining 3, and a closed leaf task whose
                // assignment has planned 5 and remaining 2. These give planned 13, actual 4 and
                // forecast 5, because the closed task's own row is skipped and the open task's
                // assignment adds only remaining effort.
                return db
                    .Query<ProjectSummaryDTO>(query.ParseQueryForTempDb(args.ResourceId, args.ProjectId, true), parameters, commandTimeout: 0, commandType: CommandType.Text).ToList();
            }                  
        }
    #endregion
        #region Constructor
        /// <summary>
        /// Takes no dependencies; Get opens a fresh connection on each call, so the instance keeps
        /// no state between calls.
        /// </summary>
        public ProjectSummaryRepository()
        {
        }
        #endregion
    }
}
