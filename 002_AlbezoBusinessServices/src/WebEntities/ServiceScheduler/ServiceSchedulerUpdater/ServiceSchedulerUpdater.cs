/*
 * Applies the service scheduler's pending distribution edits to the task assignment and demand
 * tables in one SQL batch, then reports which existing assignments were updated or deleted. The
 * public Save checks its inputs and stores the execution context and connection provider in
 * fields. It then hands off to a private Save, which opens a connection, passes the batch through
 * TempDbUtility.ParseQueryForTempDb and runs the result with Dapper. Each row of the batch's
 * closing SELECT becomes a DemandChange with a Delete or Update change type. The two Save methods
 * share state only through the two fields, so the public overload has to set them before the
 * private one runs.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Dapper;
using Albezo.BusinessServices.Publishers;
using Albezo.CommonServices;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using CommonChangeType = Albezo.CommonServices.Framework.ChangeType;

namespace Albezo.BusinessServices.WebEntities.ServiceScheduler.ServiceSchedulerUpdater
{
    /// <summary>
    /// Implements IServiceSchedulerUpdater with no constructor; everything it uses arrives through
    /// the arguments of Save. The arguments are kept in instance fields rather than passed along,
    /// so each call to Save overwrites the context and provider left by the previous call on the
    /// same instance.
    /// </summary>
    public class ServiceSchedulerUpdater : IServiceSchedulerUpdater
    {
        /// <summary>
        /// Connection source for the current Save call. It is assigned only after the argument
        /// checks, and the private Save reads it to open the single connection that runs the whole
        /// batch.
        /// </summary>
        private IConnectionProvider _connectionProvider;
        private IExecutionContext _executionContext;
        /// <summary>
        /// Validates both arguments, keeps them in the fields and returns the private Save's list.
        /// An empty list is a normal result. It comes back when the change table holds no rows, or
        /// when every touched assignment was newly created, because the closing SELECT leaves out
        /// rows whose New flag is set.
        /// </summary>
        public IEnumerable<DemandChange> Save(IExecutionContext executionContext, IConnectionProvider connectionProvider)
        {
            // The null checks run before the ResourceId test and before either field is assigned.
            // The executionContext check must come first because the next test dereferences
            // executionContext.ResourceId.
            executionContext.ArgumentIsNotNull(nameof(executionContext));
            connectionProvider.ArgumentIsNotNull(nameof(connectionProvider));

            // An empty ResourceId is rejected with ArgumentOutOfRangeException naming the
            // ResourceId property. The batch needs a real resource id, since that id both selects
            // the rewritten query text and is written as the creator and updater of changed rows.
            if (executionContext.ResourceId == Guid.Empty)
                throw new ArgumentOutOfRangeException(nameof(executionContext.ResourceId));
            // The fields are assigned only once the ResourceId test has passed, so the private
            // Save never runs with a context whose ResourceId is empty.
            _executionContext = executionContext;
            _connectionProvider = connectionProvider;
            // Delegates to the parameterless overload, which reads only the two fields just set.
            // Moving this call above the assignments would run the batch with the previous call's
            // context, or with a null provider on a fresh instance.
            return Save();
        }

        /// <summary>
        /// Opens one connection and runs the whole batch as one command; no transaction is started
        /// here in C#. Inside the batch, only the DemandItems, DailyDistribution and
        /// DailyTimeDistribution inserts sit between BEGIN TRAN and COMMIT TRAN. The
        /// TaskAssignment, work default and UDF writes before that block, and the staging-table
        /// refresh after it, run outside that transaction.
        /// </summary>
        private IEnumerable<DemandChange> Save()
        {
            // The using block disposes the connection after the list is built, or when Query
            // throws. No other member holds on to the connection.
            using (var connection = _connectionProvider.GetConnection())
            {
                // The query constant is first passed to TempDbUtility.ParseQueryForTempDb with the
                // resource id, AlbezoEntity.ServiceScheduler and true; the text it returns is what
                // actually runs. The anonymous object binds @ResourceId, the one variable the
                // batch uses without declaring it. Rows arrive as dynamic objects carrying Deleted
                // and TaskAssignmentId. For example, a row with Deleted = 1 and id A becomes
                // DemandChange(Delete, A), while a row with Deleted = 0 and id B becomes
                // DemandChange(Update, B).
                var demandChanges = connection.Query(TempDbUtility.ParseQueryForTempDb(UpdateAssignmentQuery, _executionContext.ResourceId, AlbezoEntity.ServiceScheduler, true),
                    new { ResourceId = _executionContext.ResourceId }).Select(x => new DemandChange(
                        x.Deleted ? CommonChangeType.Delete : CommonChangeType.Update,
                        x.TaskAssignmentId));
                // ToList builds the DemandChange list while the connection is still open. Callers
                // therefore get a finished list rather than a deferred Select, and enumerating it
                // again does not rerun the batch.
                return demandChanges.ToList();
            }
        }

        private const string UpdateAssignmentQuery = @"

BEGIN
    DECLARE @NULLID UNIQUEIDENTIFIER= '00000000-0000-0000-0000-000000000000', @CalculateConversionToDay BIT= 0x0, @Now DATETIME= GETDATE();
    CREATE TABLE #PND_WorkingDaysConversionDay
    (LevelType       CHAR(1) NOT NULL, 
     LevelTypeId     UNIQUEIDENTIFIER NOT NULL, 
     EntityId        UNIQUEIDENTIFIER NOT NULL, 
     FiscalPeriodId  UNIQUEIDENTIFIER, 
     StartPeriod     DATETIME, 
     EndPeriod       DATETIME, 
     WorkingDays     INT DEFAULT 0, 
     ConversionToDay NUMERIC(5, 3) DEFAULT 0, 
     ResourceId      UNIQUEIDENTIFIER
    );
    DECLARE @Assignment TABLE
    (ID               INT IDENTITY, 
     TaskAssignmentId UNIQUEIDENTIFIER, 
     TaskId           UNIQUEIDENTIFIER, 
     ResourceId       UNIQUEIDENTIFIER, 
     New              BIT DEFAULT 0x0, 
     Deleted          BIT DEFAULT 0x0, 
     PreviousID       BIGINT
    );
    DECLARE @AssignmentDailyDistribution TABLE
    (TaskAssignmentId UNIQUEIDENTIFIER, 
     ResourceId       UNIQUEIDENTIFIER, 
     DemandDate       DATE, 
     DemandHours      NUMERIC(12, 5), 
     StartTime        DATETIME, 
     Changed          BIT DEFAULT 0x0
    );
    DECLARE @TotalAssignment TABLE
    (ResourceId       UNIQUEIDENTIFIER, 
     TaskAssignmentId UNIQUEIDENTIFIER, 
     PlannedStart     DATE, 
     PlannedFinish    DATE, 
     PlannedHours     NUMERIC(12, 5)
    );
    DECLARE @DemandItems TABLE
    (ID       BIGINT, 
     EntityId UNIQUEIDENTIFIER
    );
    DECLARE @OffsetPeriods TABLE
    (ResourceId UNIQUEIDENTIFIER, 
     StartTime  DATETIME, 
     EndTime    DATETIME, 
     UTCOffset  INT
    );
    IF EXISTS
    (
        SELECT TOP 1 1
        FROM [~ServiceSchedulerTaskAssignmentsDistributionChange] WITH(NOLOCK)
    )
        BEGIN
            UPDATE [~ServiceSchedulerTaskAssignmentsDistributionChange]
              SET 
                  TaskAssignmentId = ta.TaskAssignmentId
            FROM [~ServiceSchedulerTaskAssignmentsDistributionChange] sta WITH(NOLOCK)
                 INNER JOIN TaskAssignment ta WITH(NOLOCK) ON sta.TaskId = ta.TaskId
                                                              AND sta.ResourceId = ta.ResourceId
                                                              AND ta.Deleted = 0x0;
            INSERT INTO @Assignment
            (TaskId, 
             ResourceId, 
             TaskAssignmentId, 
             New
            )
                   SELECT tt.TaskId, 
                          tt.ResourceId, 
                          tt.TaskAssignmentId,
                          CASE
                              WHEN ta.TaskAssignmentId IS NULL
                              THEN 0x1
                              ELSE 0x0
                          END
                   FROM
                   (
                       SELECT DISTINCT 
                              TaskId, 
                              TaskAssignmentId, 
                              ResourceId
                       FROM [~ServiceSchedulerTaskAssignmentsDistributionChange] WITH(NOLOCK)
                   ) tt
                   LEFT JOIN TaskAssignment ta WITH(NOLOCK) ON tt.TaskAssignmentId = ta.TaskAssignmentId
                   UNION
                   SELECT ta.TaskId, 
                          ta.ResourceId, 
                          ta.TaskAssignmentId, 
                          0x0
                   FROM
                   (
                       SELECT DISTINCT 
                              sta.TaskAssignmentId
                       FROM [~ServiceSchedulerTaskAssignmentsDistributionChange] sch WITH(NOLOCK)
                            INNER JOIN [~ServiceSchedulerTaskAssignmentsDistribution] sta WITH(NOLOCK) ON sta.Id = sch.Id
                   ) tt
                   INNER JOIN TaskAssignment ta WITH(NOLOCK) ON tt.TaskAssignmentId = ta.TaskAssignmentId
                                                                AND ta.Deleted = 0x0;
            UPDATE @Assignment
              SET 
                  PreviousID = tt.MAXID
            FROM @Assignment a
                 CROSS APPLY
            (
                SELECT MAX(ID) MAXID
                FROM DemandItems di WITH(NOLOCK)
                WHERE di.EntityId = a.TaskAssignmentId
            ) tt
                 INNER JOIN TaskAssignment ta WITH(NOLOCK) ON ta.TaskAssignmentId = a.TaskAssignmentId
                                                              AND a.New = 0x0
                                                              AND ta.Deleted = 0x0;
            INSERT INTO @AssignmentDailyDistribution
            (TaskAssignmentId, 
             ResourceId, 
             DemandDate, 
             DemandHours, 
             StartTime
            )
                   SELECT a.TaskAssignmentId, 
                          a.ResourceId, 
                          dtd.DemandDate, 
                          dtd.DemandHours, 
                          dtd.UTCStartTime
                   FROM @Assignment a
                        INNER JOIN DailyTimeDistribution dtd WITH(NOLOCK) ON dtd.ID = a.PreviousID
                                                                             AND NOT EXISTS
                   (
                       SELECT TOP 1 1
                       FROM [~ServiceSchedulerTaskAssignmentsDistribution] sta WITH(NOLOCK)
                            INNER JOIN [~ServiceSchedulerTaskAssignmentsDistributionChange] sch WITH(NOLOCK) ON sta.Id = sch.Id
                       WHERE sta.TaskAssignmentId = a.TaskAssignmentId
                             AND sta.StartTime = dtd.UTCStartTime
                   )
                   WHERE a.New = 0x0;
            INSERT INTO @AssignmentDailyDistribution
            (TaskAssignmentId, 
             ResourceId, 
             DemandDate, 
             DemandHours, 
             StartTime, 
             Changed
            )
                   SELECT a.TaskAssignmentId, 
                          a.ResourceId, 
                          sch.DemandDate, 
                          sch.Effort, 
                          sch.StartTime, 
                          0x1
                   FROM [~ServiceSchedulerTaskAssignmentsDistributionChange] sch WITH(NOLOCK)
                        INNER JOIN @Assignment a ON sch.TaskId = a.Taskid
                                                    AND sch.ResourceId = a.ResourceId
                                                    AND sch.UserAction <> 'D';
            INSERT INTO @OffsetPeriods
            (ResourceId, 
             StartTime, 
             EndTime, 
             UTCOffset
            )
                   SELECT tt.ResourceId, 
                          tt2.UTCStartTime, 
                          tt2.UTCEndTime, 
                          tt2.OFFSET
                   FROM
                   (
                       SELECT a.ResourceId, 
                              MIN(a.DemandDate) MINStartTime, 
                              MAX(DemandDate) MAXStartTime
                       FROM @AssignmentDailyDistribution a
                       WHERE a.Changed = 0x1
                       GROUP BY a.ResourceId
                   ) tt
                   INNER JOIN ResourceExtension re WITH(NOLOCK) ON re.ResourceId = tt.ResourceId
                                                                   AND ISNULL(re.TimeZone, '') <> ''
                   CROSS APPLY dbo.[FT_UtcToLocalOffsets](re.TimeZone, DATEADD(dd, -1, tt.MINStartTime), DATEADD(dd, 1, tt.MAXStartTime)) tt2;
            UPDATE @AssignmentDailyDistribution
              SET 
                  DemandDate = dbo.F_DROPTIME(DATEADD(mi, op.UTCOffset * 60, ad.StartTime))
            FROM @AssignmentDailyDistribution ad
                 INNER JOIN @OffsetPeriods op ON ad.Changed = 0x1
                                                 AND ad.ResourceId = op.ResourceId
                                                 AND ad.DemandDate BETWEEN op.StartTime AND op.EndTime;
            UPDATE [~ServiceSchedulerTaskAssignmentsDistributionChange]
              SET 
                  DemandDate = ad.DemandDate
            FROM [~ServiceSchedulerTaskAssignmentsDistributionChange] sta WITH(NOLOCK)
                 INNER JOIN @AssignmentDailyDistribution ad ON sta.TaskAssignmentId = ad.TaskAssignmentId
                                                               AND sta.StartTime = ad.StartTime
                                                               AND ad.Changed = 0x1;
            UPDATE @Assignment
              SET 
                  Deleted = 0x1
            FROM @Assignment a
            WHERE NOT EXISTS
            (
                SELECT TOP 1 1
                FROM @AssignmentDailyDistribution ad
                WHERE a.TaskAssignmentId = ad.TaskAssignmentId
            );
            IF EXISTS
            (
                SELECT TOP 1 1
                FROM @Assignment
                WHERE New = 0x1
                      AND Deleted = 0x0
            )
                BEGIN
                    SET @CalculateConversionToDay = 0x1;
            END;
            INSERT INTO @TotalAssignment
            (ResourceId, 
             TaskAssignmentId, 
             PlannedStart, 
             PlannedFinish, 
             PlannedHours
            )
                   SELECT a.ResourceId, 
                          a.TaskAssignmentId, 
                          ISNULL(tt.PlannedStart, ta.PlannedStart), 
                          ISNULL(tt.PlannedFinish, ta.PlannedFinish), 
                          ISNULL(tt.PlannedHours, 0)
                   FROM @Assignment a
                        LEFT JOIN TaskAssignment ta WITH(NOLOCK) ON a.TaskId = ta.TaskId
                                                                    AND a.ResourceId = ta.ResourceId
                                                                    AND ta.Deleted = 0x0
                        OUTER APPLY
                   (
                       SELECT MIN(sda.DemandDate) PlannedStart, 
                              MAX(sda.DemandDate) PlannedFinish, 
                              SUM(sda.DemandHours) PlannedHours
                       FROM @AssignmentDailyDistribution sda
                       WHERE a.TaskAssignmentId = sda.TaskAssignmentId
                   ) tt;
            INSERT INTO #PND_WorkingDaysConversionDay
            (LevelType, 
             LevelTypeId, 
             EntityId, 
             StartPeriod, 
             EndPeriod
            )
                   SELECT 'r', 
                          ta.ResourceId, 
                          ta.TaskAssignmentId, 
                          ta.PlannedStart, 
                          ta.PlannedFinish
                   FROM @TotalAssignment ta
                   WHERE ta.PlannedStart IS NOT NULL
                         AND ta.PlannedFinish IS NOT NULL;
            EXEC dbo.PND_WorkingDaysConversionDay 
                 0x1, 
                 @CalculateConversionToDay;
            IF EXISTS
            (
                SELECT TOP 1 1
                FROM @Assignment
                WHERE New = 0x1
                      AND Deleted = 0x0
            )
                BEGIN
                    INSERT INTO TaskAssignment
                    (CustomerId, 
                     EngagementId, 
                     ProjectId, 
                     TaskId, 
                     TaskAssignmentId, 
                     GlobalWorkgroupId, 
                     WorkgroupId, 
                     ResourceId, 
                     LoadingMethod, 
                     PlannedStart, 
                     PlannedFinish, 
                     PlannedHours, 
                     ForecastStart, 
                     ForecastFinish, 
                     RemainingHours, 
                     ActualHours, 
                     PercentComplete, 
                     BillingRole, 
                     FunctionId, 
                     IncludeInRD, 
                     Statusnotrequired, 
                     Locked, 
                     SoftBooked, 
                     ConversionToDay, 
                     WorkingDays, 
                     WorkingDaysRemaining, 
                     CreatedOn, 
                     CreatedBy, 
                     UpdatedOn, 
                     UpdatedBy, 
                     Deleted
                    )
                           SELECT t.CustomerId, 
                                  t.EngagementId, 
                                  t.ProjectId, 
                                  t.TaskId, 
                                  a.TaskAssignmentId, 
                                  wm.GlobalWorkgroupID, 
                                  wm.WorkGroupId, 
                                  a.ResourceId, 
                                  3, 
                                  tta.PlannedStart, 
                                  tta.PlannedFinish, 
                                  tta.PlannedHours, 
                                  tta.PlannedStart, 
                                  tta.PlannedFinish, 
                                  tta.PlannedHours, 
                                  0, 
                                  0, 
                                  t.BillingRole, 
                                  t.FunctionId, 
                                  t.IncludeInRD, 
                                  t.Statusnotrequired, 
                                  0x0, --locked 
                                  0x0, --softbboked -- ,
                                  pnd.ConversionToDay, 
                                  pnd.WorkingDays, 
                                  pnd.WorkingDays, 
                                  @Now, 
                                  @ResourceId, 
                                  @Now, 
                                  @ResourceId, 
                                  0x0
                           FROM @Assignment a
                                INNER JOIN Tasks t WITH(NOLOCK) ON a.TaskId = t.Taskid
                                                                   AND a.New = 0x1
                                                                   AND a.Deleted = 0x0
                                INNER JOIN @TotalAssignment tta ON a.TaskAssignmentid = tta.TaskAssignmentid
                                INNER JOIN WorkgroupMember wm WITH(NOLOCK) ON wm.ResourceId = a.ResourceId
                                                                              AND wm.Historical = 0x0
                                INNER JOIN #PND_WorkingDaysConversionDay pnd WITH(NOLOCK) ON a.TaskAssignmentId = pnd.EntityId
                           WHERE NOT EXISTS
                           (
                               SELECT TOP 1 1
                               FROM TaskAssignment ta WITH(NOLOCK)
                               WHERE ta.TaskAssignmentid = a.TaskAssignmentId
                           );

                    --- Work Defaults
                    INSERT INTO TaskAssignmentWorkDefaults
                    (TaskAssignmentID, 
                     WorkLocationGroupID, 
                     WorkLocationID, 
                     WorkCodeCategoryID, 
                     WorkCodeID, 
                     AllowTALocOverride, 
                     AllowTAWorkCodeOverride
                    )
                           SELECT a.TaskAssignmentId, 
                                  tawd.WorkLocationGroupID, 
                                  tawd.WorkLocationID, 
                                  tawd.WorkCodeCategoryID, 
                                  tawd.WorkCodeID, 
                                  t.AllowTALocOverride, 
                                  t.AllowTAWorkCodeOverride
                           FROM @Assignment a
                                INNER JOIN Tasks t WITH(NOLOCK) ON a.TaskId = t.Taskid
                                                                   AND a.New = 0x1
                                                                   AND a.Deleted = 0x0
                                INNER JOIN TaskWorkDefaults tawd WITH(NOLOCK) ON t.TaskId = tawd.TaskId
                           WHERE NOT EXISTS
                           (
                               SELECT TOP 1 1
                               FROM TaskAssignmentworkdefaults wd WITH(NOLOCK)
                               WHERE wd.TaskAssignmentID = a.TaskAssignmentId
                           );

                    ------------------------ TEXT AND CODES -------------
                    INSERT INTO UDFCode
                    (EntityId, 
                     ItemName, 
                     Entity, 
                     UDFCode, 
                     UpdatedOn, 
                     UpdatedBy
                    )
                           SELECT a.TaskAssignmentId, 
                                  ud.ItemName, 
                                  'TSA', 
                                  ud.UDFCode, 
                                  @Now, 
                                  @ResourceId
                           FROM @Assignment a
                                INNER JOIN UDFCODE ud WITH(NOLOCK) ON a.New = 0x1
                                                                      AND a.Deleted = 0x0
                                                                      AND ud.EntityID = a.TaskId;
                    INSERT INTO UDFText
                    (EntityId, 
                     ItemName, 
                     Entity, 
                     UDFText, 
                     UpdatedOn, 
                     UpdatedBy, 
                     AdditionalId
                    )
                           SELECT a.TaskAssignmentId, 
                                  ud.ItemName, 
                                  'TSA', 
                                  ud.UDFText, 
                                  @Now, 
                                  @ResourceId, 
                                  @NULLID
                           FROM @Assignment a
                                INNER JOIN UDFText ud WITH(NOLOCK) ON a.New = 0x1
                                                                      AND a.Deleted = 0x0
                                                                      AND ud.EntityID = a.TaskId;
                    INSERT INTO UDFDate
                    (EntityId, 
                     ItemName, 
                     Entity, 
                     UDFDate, 
                     UpdatedOn, 
                     UpdatedBy, 
                     AdditionalId
                    )
                           SELECT a.TaskAssignmentId, 
                                  ud.ItemName, 
                                  'TSA', 
                                  ud.UDFDate, 
                                  @Now, 
                                  @ResourceId, 
                                  @NULLID
                           FROM @Assignment a
                                INNER JOIN UDFDate ud WITH(NOLOCK) ON a.New = 0x1
                                                                      AND a.Deleted = 0x0
                                                                      AND ud.EntityID = a.TaskId;
                    INSERT INTO UDFNumber
                    (EntityId, 
                     ItemName, 
                     Entity, 
                     UDFNumber, 
                     UpdatedOn, 
                     UpdatedBy, 
                     AdditionalId
                    )
                           SELECT a.TaskAssignmentId, 
                                  ud.ItemName, 
                                  'TSA', 
                                  ud.UDFNumber, 
                                  @Now, 
                                  @ResourceId, 
                                  @NULLID
                           FROM @Assignment a
                                INNER JOIN UDFNumber ud WITH(NOLOCK) ON a.New = 0x1
                                                                        AND a.Deleted = 0x0
                                                                        AND ud.EntityID = a.TaskId;
            END;
            IF EXISTS
            (
                SELECT TOP 1 1
                FROM @Assignment
                WHERE Deleted = 0x1
            )
                BEGIN
                    UPDATE @Assignment
                      SET 
                          Deleted = 0x0
                    FROM @Assignment a
                    WHERE Deleted = 0x1
                          AND EXISTS
                    (
                        SELECT TOP 1 1
                        FROM Time t WITH(NOLOCK)
                        WHERE t.TaskId = a.TaskId
                              AND t.ResourceId = a.ResourceId
                    )
                          OR EXISTS
                    (
                        SELECT TOP 1 1
                        FROM Expense e WITH(NOLOCK)
                        WHERE e.AssociatedTaskId = a.TaskId
                              AND e.ResourceId = a.ResourceId
                    )
                          OR EXISTS
                    (
                        SELECT TOP 1 1
                        FROM Subproject sp WITH(NOLOCK)
                        WHERE sp.TaskAssignmentId = a.TaskAssignmentId
                    );
                    UPDATE Taskassignment
                      SET 
                          Updatedon = @Now, 
                          Updatedby = @ResourceId, 
                          Deleted = 0x1
                    FROM @Assignment a
                         INNER JOIN Taskassignment ta WITH(NOLOCK) ON a.TaskAssignmentId = ta.TaskAssignmentId
                    WHERE a.Deleted = 0x1
                          AND ta.Deleted = 0x0;
            END;
            UPDATE Taskassignment
              SET 
                  PlannedStart = ISNULL(tta.PlannedStart, ta.PlannedStart), 
                  PlannedFinish = ISNULL(tta.PlannedFinish, ta.PlannedFinish), 
                  PlannedHours = ISNULL(tta.PlannedHours, 0), 
                  RemainingHours = CASE  WHEN Statused = 0x0 THEN  ISNULL(tta.PlannedHours, 0)  ELSE RemainingHours END,
                  Duration = ISNULL(pnd.WorkingDays, ta.Duration), 
                  WorkingDays = ISNULL(pnd.WorkingDays, ta.WorkingDays), 
                  Updatedon = @Now, 
                  Updatedby = @ResourceId, 
                  Deleted = 0x0
            FROM @Assignment a
                 INNER JOIN Taskassignment ta WITH(NOLOCK) ON a.TaskAssignmentId = ta.TaskAssignmentId
                 LEFT JOIN #PND_WorkingDaysConversionDay pnd WITH(NOLOCK) ON a.TaskAssignmentId = pnd.EntityId
                 LEFT JOIN @TotalAssignment tta ON a.TaskAssignmentid = tta.TaskAssignmentid
            WHERE a.New = 0x0
                  AND a.Deleted = 0x0;
            BEGIN TRAN;
            INSERT INTO DemandItems(EntityId)
            OUTPUT INSERTED.ID, 
                   INSERTED.EntityId
                   INTO @DemandItems
                   SELECT a.TaskAssignmentId
                   FROM @Assignment a
                   WHERE a.Deleted = 0x0;
            INSERT INTO DailyDistribution
            (Id, 
             DemandHours, 
             DemandDate
            )
                   SELECT di.ID, 
                          SUM(ad.DemandHours), 
                          ad.DemandDate
                   FROM @Assignment a
                        INNER JOIN @AssignmentDailyDistribution ad ON a.TaskAssignmentId = ad.TaskAssignmentId
                                                                      AND a.Deleted = 0x0
                        INNER JOIN @DemandItems di ON a.TaskAssignmentId = di.EntityId
                   GROUP BY di.ID, 
                            ad.DemandDate;
            INSERT INTO DailyTimeDistribution
            (ID, 
             DemandDate, 
             DemandHours, 
             UTCStartTime, 
             UTCEndTime, 
             TimeZone, 
             Enforced, 
             CreatedBy, 
             CreatedOn
            )
                   SELECT di.ID, 
                          ad.DemandDate, 
                          dt.DemandHours, 
                          dt.UTCStartTime, 
                          dt.UTCEndTime, 
                          dt.TimeZone, 
                          dt.Enforced, 
                          dt.CreatedBy, 
                          dt.CreatedOn
                   FROM @Assignment a
                        INNER JOIN @AssignmentDailyDistribution ad ON a.TaskAssignmentId = ad.TaskAssignmentId
                                                                      AND a.Deleted = 0x0
                                                                      AND ad.Changed = 0x0
                                                                      AND a.New = 0x0
                        INNER JOIN DailyTimeDistribution dt WITH(NOLOCK) ON dt.ID = a.PreviousID
                                                                            AND ad.StartTime = dt.UTCStartTime
                        INNER JOIN @DemandItems di ON a.TaskAssignmentId = di.EntityId
                   UNION
                   SELECT di.ID, 
                          sta.DemandDate, 
                          sta.Effort, 
                          sta.StartTime, 
                          sta.EndTime, 
                          sta.TimeZone, 
                          sta.Enforced, 
                          @ResourceId, 
                          @Now
                   FROM @Assignment a
                        INNER JOIN [~ServiceSchedulerTaskAssignmentsDistributionChange] sta WITH(NOLOCK) ON a.TaskAssignmentId = sta.TaskAssignmentId
                                                                                                            AND a.Deleted = 0x0
                                                                                                            AND sta.UserAction <> 'D'
                        INNER JOIN @DemandItems di ON a.TaskAssignmentId = di.EntityId;
            COMMIT TRAN;
    END;
    DELETE [~ServiceSchedulerTaskAssignmentsDistribution]
    FROM [~ServiceSchedulerTaskAssignmentsDistribution] sd WITH(NOLOCK)
         INNER JOIN [~ServiceSchedulerTaskAssignmentsDistributionChange] sta WITH(NOLOCK) ON sd.Id = sta.Id;
    DELETE [~ServiceSchedulerTaskAssignments]
    FROM [~ServiceSchedulerTaskAssignments] sa WITH(NOLOCK)
         INNER JOIN @Assignment a ON a.Deleted = 0x1
                                     AND a.TaskId = sa.TaskId
                                     AND a.ResourceId = sa.ResourceId;
    INSERT INTO [~ServiceSchedulerTaskAssignments]
    (TaskAssignmentId, 
     ResourceId, 
     TaskId, 
     TaskName, 
     [Committed], 
     Editable
    )
           SELECT ta.TaskAssignmentId, 
                  ta.ResourceId, 
                  t.TaskId, 
                  t.Name, 
                  sc.[Committed], 
                  0x1
           FROM @Assignment a
                INNER JOIN TaskAssignment ta WITH(NOLOCK) ON a.New = 0x1
                                                             AND a.Deleted = 0x0
                                                             AND a.TaskAssignmentId = ta.TaskAssignmentId
                                                             AND ta.Deleted = 0x0
                INNER JOIN Tasks t WITH(NOLOCK) ON ta.TaskId = t.TaskId
                                                   AND t.Deleted = 0x0
                INNER JOIN Project p WITH(NOLOCK) ON t.ProjectId = p.ProjectId
                                                     AND p.Deleted = 0x0
                INNER JOIN ScenarioCommittedStatus sc WITH(NOLOCK) ON sc.Type = 'PRJ'
                                                                      AND sc.StatusCode = p.ProjectStatus
                                                                      AND ta.Softbooked = sc.SoftBooked;
    INSERT INTO [~ServiceSchedulerTaskAssignmentsDistribution]
    (Id, 
     TaskAssignmentId, 
     DemandDate, 
     StartTime, 
     EndTime, 
     Effort, 
     TimeZone, 
     Enforced, 
     UserAction
    )
           SELECT sta.Id, 
                  a.TaskAssignmentId, 
                  sta.DemandDate, 
                  sta.StartTime, 
                  sta.EndTime, 
                  sta.Effort, 
                  sta.TimeZone, 
                  sta.Enforced, 
                  ''
           FROM @Assignment a
                INNER JOIN [~ServiceSchedulerTaskAssignmentsDistributionChange] sta WITH(NOLOCK) ON a.TaskId = sta.TaskId
                                                                                                    AND a.ResourceId = sta.ResourceId
                                                                                                    AND sta.UserAction <> 'D'
           WHERE a.Deleted = 0x0;
    DELETE [~ServiceSchedulerTaskAssignmentsDistributionChange];
    SELECT Deleted, 
           TaskAssignmentId
    FROM @Assignment
    WHERE New <> 0x1;
    DROP TABLE #PND_WorkingDaysConversionDay;
END;
";


    }
}
