/*
 * Checks pending Service Scheduler changes for resource overbooking and reports which changed
 * items land on an overbooked day. Get validates its context, then runs a single SQL batch, kept
 * as a constant, through Dapper. It uses a connection from the injected provider, with any ambient
 * transaction suppressed. The batch fills table variables in order: the changed items, the
 * affected resources and their date windows, the other committed demand and calendar time in those
 * windows, per-day totals, and finally the flagged rows. Each returned row becomes a
 * ServiceSchedulerItemModel whose Attributes carry the row's Id, ErrorCode, FailureType and
 * utcOffset.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Albezo.BusinessServices.Repositories.ServiceScheduler;
using Albezo.CommonServices;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Dapper;
using Albezo.WebApi.Models.ServiceScheduler;

namespace Albezo.BusinessServices.Repositories.ServiceScheduler
{
    /// <summary>
    /// Capacity is checked per resource per local day. A resource counts only while it is a
    /// current, non-historical member of a workgroup that prevents or warns on overbooking. Its
    /// HoursPerDay is its capacity per day times the workgroup's PercentAvailableWork over 100, so
    /// 8 hours at 75 gives 6.0. Effort is summed over non-deleted items, but only on days holding
    /// at least one non-deleted change. A day summing 6.5 exceeds 6.0 and is flagged: with the
    /// failure code when the workgroup prevents overbooking, otherwise with the warning code.
    /// </summary>
    public class ResourceLevelingValidatorRepository : IResourceLevelingValidatorRepository
    {
        private const string ValidateResourceLeveling =

@"
BEGIN
    SET NOCOUNT ON;
    DECLARE @ResOverBookedFailure INT= -4501, @ResOverBookedWarning INT= -4502, @Failure TINYINT= 0, @Warning TINYINT= 1, @UTCOffsetDate DATE=
    (
        SELECT UTCOffsetDate
        FROM [~ServiceSchedulerSettings] WITH(NOLOCK)
    );
    DECLARE @CommitedItems TABLE
    (Id            UNIQUEIDENTIFIER, 
     ResourceId    UNIQUEIDENTIFIER, 
     EntityId      UNIQUEIDENTIFIER, 
     ParentId      UNIQUEIDENTIFIER DEFAULT '00000000-0000-0000-0000-000000000000', 
     utcDemandDate DATETIME, 
     DemandDate    DATETIME, 
     utcOffset     INT, 
     Effort        NUMERIC(12, 5), 
     Changed       BIT DEFAULT 0x0, 
     UserAction    CHAR(1) DEFAULT ''
    );
    DECLARE @Result TABLE
    (ResourceId  UNIQUEIDENTIFIER, 
     utcOffset   INT, 
     Effort      NUMERIC(12, 5), 
     FailureType INT DEFAULT 0, 
     ErrorCode   INT DEFAULT 0
    );
    DECLARE @Resources TABLE
    (ResourceId               UNIQUEIDENTIFIER, 
     MinDate                  DATETIME, 
     MaxDate                  DATETIME, 
     HoursPerDay              NUMERIC(5, 3) DEFAULT 0, 
     PreventOverbookResources BIT DEFAULT 0x0
    );
    DECLARE @ResourceOffsetPeriods TABLE
    (ResourceId UNIQUEIDENTIFIER, 
     StartTime  DATETIME, 
     EndTime    DATETIME, 
     UTCOffset  INT
    );
    DECLARE @Calendar TABLE
    (ResourceId     UNIQUEIDENTIFIER, 
     AvailabilityId UNIQUEIDENTIFIER, 
     Effort         NUMERIC(12, 5), 
     StartDate      DATE, 
     EndDate        DATE
    );
    DECLARE @ResourceBoundaries TABLE
    (ResourceId UNIQUEIDENTIFIER, 
     StartDate  DATE, 
     EndDate    DATE
    );
    DECLARE @NonWorkingDays TABLE
    (ResourceId     UNIQUEIDENTIFIER, 
     NonWorkingDate DATE
    );
    IF EXISTS
    (
        SELECT TOP 1 1
        FROM ServerSettings WITH(NOLOCK)
        WHERE EnableResourceLeveling = 0x1
    )
        BEGIN
            INSERT INTO @CommitedItems
            (Id, 
             ResourceId, 
             EntityId, 
             ParentId, 
             utcDemandDate, 
             utcOffset, 
             Effort, 
             Changed, 
             UserAction
            )
                   SELECT sta.Id, 
                          sta.ResourceId, 
                          sta.TaskAssignmentId, 
                          sta.TaskId, 
                          sta.StartTime, 
                          0, 
                          sta.Effort, 
                          0x1, 
                          sta.UserAction
                   FROM [~ServiceSchedulerTaskAssignmentsDistributionChange] sta WITH(NOLOCK)
                        INNER JOIN Tasks t WITH(NOLOCK) ON sta.TaskId = t.TaskId
                                                           AND t.Deleted = 0x0
                        INNER JOIN Project p WITH(NOLOCK) ON t.ProjectId = p.ProjectId
                                                             AND p.Deleted = 0x0
                        LEFT JOIN TaskAssignment ta WITH(NOLOCK) ON sta.TaskId = ta.TaskId
                                                                    AND sta.ResourceId = ta.ResourceId
                                                                    AND ta.Deleted = 0x0
                        INNER JOIN ScenarioCommittedStatus sc WITH(NOLOCK) ON sc.Type = 'PRJ'
                                                                              AND sc.StatusCode = p.ProjectStatus
                                                                              AND sc.SoftBooked = ISNULL(ta.SoftBooked, 0x0);
            INSERT INTO @Resources
            (ResourceId, 
             MinDate, 
             MaxDate, 
             HoursPerDay, 
             PreventOverbookResources
            )
                   SELECT rr.ResourceId, 
                          rr.MINDate, 
                          rr.MAXDATE, 
                          (rh.HoursPerDay * wg.PercentAvailableWork) / 100.00,
                          CASE
                              WHEN wg.PreventOverbookResources = 0x1
                              THEN 0x1
                              ELSE 0x0
                          END
                   FROM
                   (
                       SELECT c.ResourceId, 
                              DATEADD(dd, -1, MIN(c.utcDemandDate)) MINDate, 
                              DATEADD(dd, 1, MAX(c.utcDemandDate)) MAXDATE
                       FROM @CommitedItems c
                       WHERE c.UserAction <> 'D'
                       GROUP BY c.ResourceId
                   ) rr
                   INNER JOIN WorkgroupMember wm WITH(NOLOCK) ON wm.ResourceId = rr.ResourceId
                                                                 AND wm.Historical = 0x0
                   INNER JOIN Workgroup wg WITH(NOLOCK) ON wg.WorkgroupId = wm.WorkgroupId
                                                           AND (wg.PreventOverbookResources = 0x1
                                                                OR wg.WarnOverbookResources = 0x1)
                   CROSS APPLY dbo.FT_GetResourceCapacityPerDay(rr.ResourceId, 0x0) rh;
            IF EXISTS
            (
                SELECT TOP 1 1
                FROM @Resources
            )
                BEGIN
                    INSERT INTO @ResourceOffsetPeriods
                    (ResourceId, 
                     StartTime, 
                     EndTime, 
                     UTCOffset
                    )
                           SELECT r.ResourceId, 
                                  tt.UTCStartTime, 
                                  tt.UTCEndTime, 
                                  tt.OFFSET
                           FROM @Resources r
                                INNER JOIN ResourceExtension re WITH(NOLOCK) ON r.ResourceId = re.ResourceId
                                CROSS APPLY dbo.FT_UtcToLocalOffsets(re.TimeZone, r.MinDate, r.MaxDate) tt;
                    UPDATE @CommitedItems
                      SET 
                          utcOffset = DATEDIFF(dd, @UTCOffsetDate, dbo.F_DROPTIME(DATEADD(mi, rp.UTCOffset * 60, utcDemandDate))), 
                          DemandDate = DATEADD(mi, rp.UTCOffset * 60, utcDemandDate)
                    FROM @CommitedItems c
                         INNER JOIN @ResourceOffsetPeriods rp ON rp.ResourceId = c.ResourceId
                                                                 AND utcDemandDate BETWEEN rp.StartTime AND rp.EndTime;
                    UPDATE @Resources
                      SET 
                          MINDate = tt.MINDate, 
                          MAXDATE = tt.MAXDATE
                    FROM @Resources r
                         CROSS APPLY
                    (
                        SELECT DATEADD(dd, -1, MIN(c.DemandDate)) MINDate, 
                               DATEADD(dd, 1, MAX(c.DemandDate)) MAXDATE
                        FROM @CommitedItems c
                        WHERE c.ResourceId = r.ResourceId
                    ) tt;

                    -- time based  assignmnets 
                    INSERT INTO @CommitedItems
                    (ResourceId, 
                     EntityId, 
                     utcDemandDate, 
                     utcOffset, 
                     Effort
                    )
                           SELECT ta.ResourceId, 
                                  ta.TaskAssignmentId, 
                                  dd.DemandDate, 
                                  DATEDIFF(dd, @UTCOffsetDate, dd.DemandDate), 
                                  dd.DemandHours
                           FROM @Resources rr
                                INNER JOIN TaskAssignment ta WITH(NOLOCK) ON ta.ResourceId = rr.ResourceId
                                                                             AND ta.Deleted = 0x0
                                                                             AND ta.PlannedHours > 0
                                                                             AND ((rr.MinDate BETWEEN ta.PlannedStart AND ta.PlannedFinish)
                                                                                  OR (rr.MaxDate BETWEEN ta.PlannedStart AND ta.PlannedFinish)
                                                                                  OR (ta.PlannedStart BETWEEN rr.MinDate AND rr.MaxDate))
                                                                             AND ISNULL(ta.TaskStatus, '') <> 'C'
                                INNER JOIN Tasks t WITH(NOLOCK) ON t.TaskId = ta.TaskId
                                INNER JOIN Project p WITH(NOLOCK) ON p.ProjectId = t.ProjectId
                                                                     AND p.ServiceSchedulerEnabled = 0x1
                                INNER JOIN ScenarioCommittedStatus sc WITH(NOLOCK) ON sc.Type = 'PRJ'
                                                                                      AND sc.Subtype = ''
                                                                                      AND p.ProjectStatus = sc.StatusCode
                                                                                      AND sc.SoftBooked = ta.SoftBooked
                                                                                      AND sc.Committed = 0x1
                                CROSS APPLY
                           (
                               SELECT MAX(ID) MAXID
                               FROM DemandItems di WITH(NOLOCK)
                               WHERE di.EntityId = ta.TaskAssignmentId
                           ) tt
                                INNER JOIN DailyTimeDistribution dd WITH(NOLOCK) ON dd.Id = tt.MAXID
                                                                                    AND dbo.F_DROPTIME(dd.UTCStartTime) BETWEEN rr.MinDate AND rr.MaxDate
                           WHERE NOT EXISTS
                           (
                               SELECT TOP 1 1
                               FROM @CommitedItems c
                                    INNER JOIN [~ServiceSchedulerTaskAssignmentsDistribution] sta WITH(NOLOCK) ON c.Id = sta.Id
                                                                                                                  AND sta.TaskAssignmentId = ta.TaskAssignmentId
                                                                                                                  AND sta.StartTime = dd.UTCStartTime
                           )
                           UNION ALL 
                           ---regular  assignmnets 
                           SELECT ta.ResourceId, 
                                  ta.TaskAssignmentId, 
                                  dd.DemandDate, 
                                  DATEDIFF(dd, @UTCOffsetDate, dd.DemandDate) OFFSET, 
                                  dd.DemandHours
                           FROM @Resources rr
                                INNER JOIN TaskAssignment ta WITH(NOLOCK) ON ta.ResourceId = rr.ResourceId
                                                                             AND ta.Deleted = 0x0
                                                                             AND ta.PlannedHours > 0
                                                                             AND ((rr.MinDate BETWEEN ta.PlannedStart AND ta.PlannedFinish)
                                                                                  OR (rr.MaxDate BETWEEN ta.PlannedStart AND ta.PlannedFinish)
                                                                                  OR (ta.PlannedStart BETWEEN rr.MinDate AND rr.MaxDate))
                                                                             AND ISNULL(ta.TaskStatus, '') <> 'C'
                                INNER JOIN Tasks t WITH(NOLOCK) ON t.TaskId = ta.TaskId
                                INNER JOIN Project p WITH(NOLOCK) ON p.ProjectId = t.ProjectId
                                                                     AND p.ServiceSchedulerEnabled = 0x0
                                INNER JOIN ScenarioCommittedStatus sc WITH(NOLOCK) ON sc.Type = 'PRJ'
                                                                                      AND sc.Subtype = ''
                                                                                      AND p.ProjectStatus = sc.StatusCode
                                                                                      AND sc.SoftBooked = ta.SoftBooked
                                                                                      AND sc.Committed = 0x1
                                CROSS APPLY
                           (
                               SELECT MAX(ID) MAXID
                               FROM DemandItems di WITH(NOLOCK)
                               WHERE di.EntityId = ta.TaskAssignmentId
                           ) tt
                                INNER JOIN DailyDistribution dd WITH(NOLOCK) ON dd.Id = tt.MAXID
                                                                                AND dd.DemandDate BETWEEN rr.MinDate AND rr.MaxDate
                           UNION ALL 
                           -- Project Team 
                           SELECT pt.ResourceId, 
                                  pt.ProjectTeamId, 
                                  dd.DemandDate, 
                                  DATEDIFF(dd, @UTCOffsetDate, dd.DemandDate) OFFSET, 
                                  dd.DemandHours
                           FROM @Resources rr
                                INNER JOIN ProjectTeam pt WITH(NOLOCK) ON pt.ResourceId = rr.ResourceId
                                                                          AND ((rr.MinDate BETWEEN pt.StartDate AND pt.FinishDate)
                                                                               OR (rr.MaxDate BETWEEN pt.StartDate AND pt.FinishDate)
                                                                               OR (pt.StartDate BETWEEN rr.MinDate AND rr.MaxDate))
                                                                          AND pt.Deleted = 0x0
                                                                          AND pt.DemandHours > 0
                                INNER JOIN Project p WITH(NOLOCK) ON p.ProjectId = pt.ProjectId
                                INNER JOIN Engagement e WITH(NOLOCK) ON p.EngagementId = e.EngagementId
                                                                        AND e.AllowPrjResourceRequest = 1
                                INNER JOIN BillingOfficeInvoiceDefaults bo WITH(NOLOCK) ON bo.BillingOfficeId = e.BillingOfficeId
                                                                                           AND bo.RestrictTaskAssignments = 1
                                INNER JOIN ScenarioCommittedStatus sc WITH(NOLOCK) ON p.ProjectStatus = sc.StatusCode
                                                                                      AND sc.[Type] = 'PRT'
                                                                                      AND sc.SoftBooked = pt.SoftBooked
                                                                                      AND sc.Committed = 0x1
                                CROSS APPLY
                           (
                               SELECT MAX(ID) MAXID
                               FROM DemandProjectTeams dp WITH(NOLOCK)
                               WHERE dp.ProjectTeamId = pt.ProjectTeamId
                           ) tt
                                INNER JOIN ProjectTeamsDailyDistribution dd WITH(NOLOCK) ON dd.Id = tt.MAXID
                                                                                            AND dd.DemandDate BETWEEN rr.MinDate AND rr.MaxDate
                           UNION ALL 
                           ---- Projected resources 
                           SELECT pr.ResourceId, 
                                  pr.ProjectedResourceId, 
                                  dd.DemandDate, 
                                  DATEDIFF(dd, @UTCOffsetDate, dd.DemandDate) OFFSET, 
                                  dd.DemandHours
                           FROM @Resources rr
                                INNER JOIN ProjectedResources pr WITH(NOLOCK) ON pr.ResourceId = rr.ResourceId
                                                                                 AND ((rr.MinDate BETWEEN pr.StartDate AND pr.FinishDate)
                                                                                      OR (rr.MaxDate BETWEEN pr.StartDate AND pr.FinishDate)
                                                                                      OR (pr.StartDate BETWEEN rr.MinDate AND rr.MaxDate))
                                INNER JOIN Engagement e WITH(NOLOCK) ON e.EngagementId = pr.EngagementId
                                                                        AND pr.TaskCreated = 0x0
                                                                        AND ISNULL(pr.EstimatedHours, 0) > 0
                                INNER JOIN ScenarioCommittedStatus sc WITH(NOLOCK) ON e.EngagementStatus = sc.StatusCode
                                                                                      AND sc.SoftBooked = pr.SoftBooked
                                                                                      AND sc.[Type] = 'ENG'
                                                                                      AND sc.Committed = 0x1
                                CROSS APPLY
                           (
                               SELECT MAX(ID) MAXID
                               FROM DemandProjectedResources dp WITH(NOLOCK)
                               WHERE dp.ProjectedResourceId = pr.ProjectedResourceId
                           ) tt
                                INNER JOIN ProjectedResourcesDailyDistribution dd WITH(NOLOCK) ON dd.Id = tt.MAXID
                                                                                                  AND dd.DemandDate BETWEEN rr.MinDate AND rr.MaxDate
                           UNION ALL 
                           ---- request demand 
                           SELECT rd.ResourceId, 
                                  rd.RequestDemandId, 
                                  dd.DemandDate, 
                                  DATEDIFF(dd, @UTCOffsetDate, dd.DemandDate) OFFSET, 
                                  dd.DemandHours
                           FROM @Resources rr
                                INNER JOIN RequestDemand rd WITH(NOLOCK) ON rd.ResourceId = rr.ResourceId
                                                                            AND ((rr.MinDate BETWEEN rd.StartDate AND rd.EndDate)
                                                                                 OR (rr.MaxDate BETWEEN rd.StartDate AND rd.EndDate)
                                                                                 OR (rd.StartDate BETWEEN rr.MinDate AND rr.MaxDate))
                                                                            AND rd.Effort > 0
                                INNER JOIN Request rq WITH(NOLOCK) ON rq.RequestId = rd.RequestId
                                INNER JOIN ScenarioCommittedStatus sc WITH(NOLOCK) ON sc.[Type] = 'REQ'
                                                                                      AND sc.SubType = rq.RequestType
                                                                                      AND sc.StatusCode = rq.RequestStatus
                                                                                      AND sc.SoftBooked = rd.SoftBooked
                                                                                      AND sc.Committed = 0x1
                                CROSS APPLY
                           (
                               SELECT MAX(ID) MAXID
                               FROM DemandRequestItems dp WITH(NOLOCK)
                               WHERE dp.RequestDemandId = rd.RequestDemandId
                           ) tt
                                INNER JOIN RequestDemandDailyDistribution dd WITH(NOLOCK) ON dd.Id = tt.MAXID
                                                                                             AND dd.DemandDate BETWEEN rr.MinDate AND rr.MaxDate
                           UNION ALL
                           ---- Services
                           SELECT os.ResourceId, 
                                  os.ServicesId, 
                                  dd.DemandDate, 
                                  DATEDIFF(dd, @UTCOffsetDate, dd.DemandDate), 
                                  dd.DemandHours
                           FROM Opportunity o WITH(NOLOCK)
                                INNER JOIN OpportunityServices os WITH(NOLOCK) ON os.OpportunityId = o.OpportunityId
                                                                                  AND o.Deleted = 0x0
                                INNER JOIN ScenarioCommittedStatus sc WITH(NOLOCK) ON CAST(o.STATUS AS VARCHAR(38)) = sc.StatusCode
                                                                                      AND sc.[Type] = 'OPP'
                                                                                      AND sc.Committed = 0x1
                                INNER JOIN @Resources rr ON os.ResourceId = rr.ResourceId
                                                            AND ((rr.MinDate BETWEEN os.StartDate AND os.EndDate)
                                                                 OR (rr.MaxDate BETWEEN os.StartDate AND os.EndDate)
                                                                 OR (os.StartDate BETWEEN rr.MinDate AND rr.MaxDate))
                                                            AND os.EstimatedTime > 0
                                CROSS APPLY
                           (
                               SELECT MAX(ID) MAXID
                               FROM DemandServices ds WITH(NOLOCK)
                               WHERE ds.ServiceId = os.ServicesId
                           ) tt
                                INNER JOIN ServicesDailyDistribution dd WITH(NOLOCK) ON dd.Id = tt.MAXID
                                                                                        AND dd.DemandDate BETWEEN rr.MinDate AND rr.MaxDate;

                    --Calendar
                    INSERT INTO @Calendar
                    (ResourceId, 
                     AvailabilityId, 
                     Effort, 
                     StartDate, 
                     EndDate
                    )
                           SELECT rr.ResourceId, 
                                  ra.AvailabilityId,
                                  CASE
                                      WHEN ra.FullDay = 0
                                      THEN(CAST(DATEDIFF(ss, ra.StartTime, ra.EndTime) AS DECIMAL) / 3600)
                                      ELSE ra.ConversionToDay
                                  END, 
                                  ra.ResourceAvailabilityDate, 
                                  ra.EndDate
                           FROM @Resources rr
                                INNER JOIN ResourceAvailability ra WITH(NOLOCK) ON ra.ResourceId = rr.ResourceId
                                                                                   AND ra.TaskId IS NULL
                                                                                   AND ((rr.MinDate BETWEEN ra.ResourceAvailabilityDate AND ra.EndDate)
                                                                                        OR (rr.MaxDate BETWEEN ra.ResourceAvailabilityDate AND ra.EndDate)
                                                                                        OR (ra.ResourceAvailabilityDate BETWEEN rr.MinDate AND rr.MaxDate))
                                                                                   AND ra.NonWorkingDay = 0
                                INNER JOIN ScenarioCommittedStatus sc WITH(NOLOCK) ON CAST(ra.Flexible AS VARCHAR(1)) = sc.StatusCode
                                                                                      AND sc.[Type] = 'CAL'
                                                                                      AND sc.Committed = 0x1;
                    IF EXISTS
                    (
                        SELECT TOP 1 1
                        FROM @Calendar
                    )
                        BEGIN
                            INSERT INTO @ResourceBoundaries
                            (ResourceId, 
                             StartDate, 
                             EndDate
                            )
                                   SELECT ResourceId, 
                                          MIN(StartDate), 
                                          MAX(EndDate)
                                   FROM @Calendar
                                   WHERE Effort > 0
                                   GROUP BY ResourceId;
                            INSERT INTO @NonWorkingDays
                            (ResourceId, 
                             NonWorkingDate
                            )
                                   SELECT rb.ResourceId, 
                                          rnw.NonWorkingDate
                                   FROM @ResourceBoundaries rb
                                        INNER JOIN ResourceNonWorkingDays rnw WITH(NOLOCK) ON rb.ResourceId = rnw.ResourceId
                                                                                              AND rnw.NonWorkingDate BETWEEN rb.StartDate AND rb.EndDate;
                            INSERT INTO @CommitedItems
                            (ResourceId, 
                             EntityId, 
                             utcDemandDate, 
                             utcOffset, 
                             Effort
                            )
                                   SELECT c.ResourceId, 
                                          c.AvailabilityId, 
                                          wd.WorkingDate, 
                                          DATEDIFF(dd, @UTCOffsetDate, wd.WorkingDate) OFFSET, 
                                          c.Effort
                                   FROM @Resources rr
                                        INNER JOIN @Calendar c ON c.ResourceId = rr.ResourceId
                                        INNER JOIN WorkingDays wd WITH(NOLOCK) ON wd.WorkingDate BETWEEN c.StartDate AND c.EndDate
                                                                                  AND wd.WorkingDate BETWEEN rr.MinDate AND rr.MaxDate
                                                                                  AND NOT EXISTS
                                   (
                                       SELECT TOP 1 1
                                       FROM @NonWorkingDays rn
                                       WHERE rn.ResourceId = c.ResourceId
                                             AND wd.WorkingDate = rn.NonWorkingDate
                                   )
                                   WHERE c.Effort > 0;
                    END;
                    INSERT INTO @Result
                    (ResourceId, 
                     utcOffset, 
                     Effort
                    )
                           SELECT c.ResourceId, 
                                  c.utcOffset, 
                                  SUM(Effort)
                           FROM @CommitedItems c
                           WHERE c.UserAction <> 'D'
                                 AND EXISTS
                           (
                               SELECT TOP 1 1
                               FROM @CommitedItems c2
                               WHERE c2.ResourceId = c.ResourceId
                                     AND c2.utcOffset = c.utcOffset
                                     AND c2.Changed = 0x1
                                     AND c2.UserAction <> 'D'
                           )
                           GROUP BY c.ResourceId, 
                                    c.utcOffset;
                    UPDATE @Result
                      SET 
                          FailureType = CASE
                                            WHEN rr.PreventOverbookResources = 0x1
                                            THEN @Failure
                                            ELSE @Warning
                                        END, 
                          ErrorCode = CASE
                                          WHEN rr.PreventOverbookResources = 0x1
                                          THEN @ResOverBookedFailure
                                          ELSE @ResOverBookedWarning
                                      END
                    FROM @Result re
                         INNER JOIN @Resources rr ON re.ResourceId = rr.ResourceId
                                                     AND re.Effort > rr.HoursPerDay;
            END;
    END;
    SELECT c.Id, 
           r.ResourceId, 
           c.EntityId, 
           r.utcOffset, 
           r.FailureType, 
           r.ErrorCode
    FROM @Result r
         INNER JOIN @CommitedItems c ON c.Changed = 0x1
                                        AND c.ResourceId = r.ResourceId
                                        AND r.utcOffset = c.utcOffset
    WHERE r.ErrorCode <> 0;
    SET NOCOUNT OFF;
END;";



        /// <summary>
        /// Readonly and assigned only in the constructor, so every Get call on an instance uses the
        /// same provider.
        /// </summary>
        private readonly IConnectionProvider _connectionProvider;


        /// <summary>
        /// Takes the single dependency, which Get uses both to open its transaction scope and to
        /// obtain its connection.
        /// </summary>
        public ResourceLevelingValidatorRepository(IConnectionProvider connectionProvider)
        {
            ObjectExtensions.ArgumentIsNotNull(connectionProvider, "connectionProvider");

            _connectionProvider = connectionProvider;
        }

        /// <inheritdoc />
        public IEnumerable<ServiceSchedulerItemModel> Get(IExecutionContext executionContext)
        {
            // The context is checked before anything else because its ResourceId is needed to
            // prepare the SQL text below.
            ObjectExtensions.ArgumentIsNotNull(executionContext, "executionContext");
            // An unset ResourceId, equal to the default Guid, is refused with
            // ArgumentOutOfRangeException before any scope or connection is opened, since the
            // value is handed to ParseQueryForTempDb.
            if (executionContext.ResourceId == default(Guid))
                throw new ArgumentOutOfRangeException("ResourceId");

            // Passing Suppress makes the query run with no ambient transaction, so it is not
            // enlisted in one the caller may have open. Because the SQL reads its tables with
            // NOLOCK hints, it may also see rows other sessions have not committed yet.
            using (_connectionProvider.CreateTransactionScope(System.Transactions.TransactionScopeOption.Suppress, System.Transactions.TransactionScopeAsyncFlowOption.Suppress))
            {
                // The connection is disposed when this block ends. ToList builds every model
                // before that, so the caller gets a finished list rather than a lazy sequence.
                using (var connection = _connectionProvider.GetConnection())
                {


                    // Besides the pending changes, the batch adds committed demand that overlaps
                    // each window: task assignments, project teams, projected resources, request
                    // demand and opportunity services. Each source is read only from the
                    // distribution tied to the highest ID in its demand table. Time-based
                    // assignment slices already present by Id among the changes are skipped.
                    // Non-task calendar entries whose Flexible value maps to a committed CAL
                    // status add their hours on each working date in range that is not a resource
                    // non-working day. A partial entry from 09:00 to 13:00 gives 14400 / 3600 =
                    // 4.0 hours.
                    return connection.Query(ValidateResourceLeveling.ParseQueryForTempDb(executionContext.ResourceId, AlbezoEntity.ServiceScheduler, true))
                                .Select(x => 
                                {
                                    // Each row is a flagged changed item: the Id and EntityId come
                                    // from the change, and the day's utcOffset, FailureType and
                                    // ErrorCode come from the totals. The int casts unbox Dapper's
                                    // dynamic columns. The SQL keeps only rows with a nonzero
                                    // ErrorCode and joins on equal utcOffset, which drops NULL
                                    // offsets, so these columns hold values. FailureType cannot
                                    // mark flagged days by itself, because its default 0 equals
                                    // @Failure, so the SQL filters on ErrorCode instead.
                                    return new ServiceSchedulerItemModel()
                                    {
                                           EntityId = x.EntityId,
                                           ResourceId = x.ResourceId,
                                           Attributes =
                                            {
                                                { "Id" ,x.Id },
                                                { "ErrorCode" ,(int) x.ErrorCode},
                                                { "FailureType" ,(int) x.FailureType},
                                                { "utcOffset" , (int)x.utcOffset }
                                            }
                                    
                                    };
                                }).ToList();

                }
            }   
        }
    }
}
