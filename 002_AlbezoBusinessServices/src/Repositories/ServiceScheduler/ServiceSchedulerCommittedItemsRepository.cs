/*
 * Reads committed project task-assignment demand for service scheduler resources and returns it as
 * per-day items, each keyed by a day offset from a reference date stored in the settings table.
 * GetCommittedItems runs one multi-statement SQL batch through Dapper on a connection from the
 * injected provider. It passes the caller's start and end day offsets as parameters and maps each
 * result row to a ServiceSchedulerCommittedItem. GetCpEntityType turns the row's Type code into an
 * AlbezoEntity. The connection provider is the only state, set once in the constructor, so calls
 * need no particular order.
 */
namespace Albezo.BusinessServices.Repositories.ServiceScheduler
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Linq;
    using CommonServices;
    using CommonServices.Extensions;
    using CommonServices.Framework;
    using Dapper;

    /// <summary>
    /// Provides access to the Service Scheduler committed items 
    /// </summary>
    public class ServiceSchedulerCommittedItemsRepository : IServiceSchedulerCommittedItemsRepository
    {
        #region Fields/Constants
        /// <summary>
        /// The batch first builds a window from UTCOffsetDate plus the two offsets. It then
        /// collects open, not-deleted assignments with positive planned hours whose plans touch
        /// that window widened by one day on each side. For each resource it gets the time-zone
        /// offset periods across its earliest start to latest finish via dbo.FT_LocalToUtcOffsets.
        /// Final rows use the highest DemandItems ID per assignment, shift each DailyDistribution
        /// date by UTCOffset hours, keep those inside the window, and report Offset as days past
        /// UTCOffsetDate. Example: offsets 0 and 6 give UTCOffsetDate to UTCOffsetDate+6, and a
        /// shifted date two days in yields Offset 2.
        /// </summary>
        private const string GetCommittedItemsQuery = @"DECLARE @UTCOffsetDate DATE=
(
    SELECT UTCOffsetDate
    FROM [~ServiceSchedulerSettings] WITH (NOLOCK)
);
DECLARE @UTCStartDate DATE= DATEADD(dd, @utcOffsetStart, @UTCOffsetDate), @UTCEndDate DATE= DATEADD(dd, @utcOffsetEnd, @UTCOffsetDate);
DECLARE @Assignments TABLE
(ResourceId    UNIQUEIDENTIFIER,
 EntityId      UNIQUEIDENTIFIER,
 PlannedStart  DATETIME,
 PlannedFinish DATETIME,
 [Type]        VARCHAR(3),
 Customer      NVARCHAR(200),
 Project       NVARCHAR(200),
 Task          NVARCHAR(255),
 Manager       NVARCHAR(410)
);
DECLARE @Resources TABLE
(ResourceId UNIQUEIDENTIFIER,
 MinDate    DATETIME,
 MaxDate    DATETIME
);
DECLARE @ResourceOffsetPeriods TABLE
(ResourceId UNIQUEIDENTIFIER,
 StartTime  DATETIME,
 EndTime    DATETIME,
 UTCOffset  INT
);
INSERT INTO @Assignments
(ResourceId,
 EntityId,
 PlannedStart,
 PlannedFinish,
 [Type],
 Customer,
 Project,
 Task,
 Manager
)
       SELECT ta.ResourceId,
              ta.TaskAssignmentId,
              ta.PlannedStart,
              ta.PlannedFinish,
              sc.Type,
              c.Name Customer,
              p.Name Project,
              t.Name Task,
              ISNULL(rr.FullName, '') Manager
       FROM [~ServiceSchedulerResources] r WITH (NOLOCK)
            INNER JOIN TaskAssignment ta WITH (NOLOCK) ON LEN(r.TimeZone) > 0
                                                          AND ta.ResourceId = r.ResourceId
                                                          AND ta.Deleted = 0x0
                                                          AND ta.PlannedHours > 0
                                                          AND (ta.PlannedStart BETWEEN DATEADD(dd, -1, @UTCStartDate) AND DATEADD(dd, 1, @UTCEndDate)
                                                               OR ta.PlannedFinish BETWEEN DATEADD(dd, -1, @UTCStartDate) AND DATEADD(dd, 1, @UTCEndDate)
                                                               OR @UTCStartDate BETWEEN DATEADD(dd, -1, ta.PlannedStart) AND DATEADD(dd, 1, ta.PlannedFinish))
                                                          AND ISNULL(ta.TaskStatus, '') <> 'C'
            LEFT JOIN Resources rr WITH (NOLOCK) ON ta.UpdatedBy = rr.ResourceId
            INNER JOIN Tasks t WITH (NOLOCK) ON t.Taskid = ta.Taskid
                                                AND t.Deleted = 0x0
            INNER JOIN Project p WITH (NOLOCK) ON p.ProjectId = ta.ProjectId
                                                  AND p.Deleted = 0x0
                                                  AND p.ServiceSchedulerEnabled = 0x0
            INNER JOIN Customer c WITH (NOLOCK) ON p.CustomerId = c.CustomerId
                                                   AND c.Deleted = 0x0
            INNER JOIN ScenarioCommittedStatus sc WITH (NOLOCK) ON sc.Type = 'PRJ'
                                                                   AND sc.Subtype = ''
                                                                   AND p.ProjectStatus = sc.StatusCode
                                                                   AND sc.SoftBooked = ta.SoftBooked
                                                                   AND sc.Committed = 0x1;
INSERT INTO @Resources
(ResourceId,
 MinDate,
 MaxDate
)
       SELECT a.ResourceId,
              MIN(a.PlannedStart),
              MAX(a.PlannedFinish)
       FROM @Assignments a
       GROUP BY a.ResourceId;
INSERT INTO @ResourceOffsetPeriods
(ResourceId,
 StartTime,
 EndTime,
 UTCOffset
)
       SELECT r.ResourceId,
              tt.StartTime,
              tt.EndTime,
              tt.Offset
       FROM @Resources r
            INNER JOIN [~ServiceSchedulerResources] sr WITH (NOLOCK) ON r.ResourceId = sr.ResourceId
            CROSS APPLY dbo.FT_LocalToUtcOffsets(sr.TimeZone, r.MinDate, r.MaxDate) tt;
SELECT a.ResourceId,
       a.EntityId,
       DATEDIFF(dd, @UTCOffsetDate, dbo.F_DROPTIME(DATEADD(mi, rp.UTCOffset * 60, CAST(da.DemandDate AS DATETIME)))) Offset,
       da.DemandHours,
       a.Type,
       a.Customer,
       a.Project,
       a.Task,
       a.Manager
FROM @Assignments a
     INNER JOIN @ResourceOffsetPeriods rp ON rp.ResourceId = a.ResourceId
     CROSS APPLY
(
    SELECT MAX(ID) MAXID
    FROM DemandItems di WITH (NOLOCK)
    WHERE di.EntityId = a.EntityId
) tt
     INNER JOIN DailyDistribution da WITH (NOLOCK) ON da.ID = tt.MAXID
                                                      AND da.DemandDate BETWEEN rp.StartTime AND rp.EndTime
                                                      AND dbo.F_DROPTIME(DATEADD(mi, rp.UTCOffset * 60, CAST(da.DemandDate AS DATETIME))) BETWEEN @UTCStartDate AND @UTCEndDate ORDER BY ResourceId,
                                                                                                                                                                                          Offset,
                                                                                                                                                                                          DemandHours DESC;";
        /// <summary>
        /// Supplies the database connections; it is assigned only in the constructor and is never
        /// null afterwards.
        /// </summary>
        private readonly IConnectionProvider _connectionProvider;
        #endregion

        #region Constructors
        /// <summary>
        /// Initializes a new instance of the <see cref="ServiceSchedulerCommittedItemsRepository"/> class
        /// </summary>
        /// <param name="connectionProvider">The connection provider.</param>
        public ServiceSchedulerCommittedItemsRepository(IConnectionProvider connectionProvider)
        {
            // Rejects a missing provider at construction, with the parameter name, so the failure
            // does not wait until the first query.
            _connectionProvider = connectionProvider ?? throw new ArgumentNullException(@"connectionProvider");
        }
        #endregion

        #region Methods
        /// <summary>
        /// Gets the committed items.
        /// </summary>
        /// <param name="resourceId">The resource id.</param>
        /// <param name="utcOffsetStart">The start UTC offset.</param>
        /// <param name="utcOffsetEnd">The end UTC offset.</param>
        /// <returns>
        /// List of committed items.
        /// </returns>
        public IEnumerable<ServiceSchedulerCommittedItem> GetCommittedItems(Guid resourceId, int utcOffsetStart, int utcOffsetEnd)
        {
            // Dapper binds these property names to the @utcOffsetStart and @utcOffsetEnd variables
            // the batch uses in DATEADD. resourceId is not among them and reaches the query only
            // through the ParseQueryForTempDb call on the query text.
            var parameters = new
            {
                utcOffsetStart,
                utcOffsetEnd
            };

            // The connection is disposed when the block exits, whether the query returns or
            // throws.
            using (IDbConnection connection = _connectionProvider.GetConnection())
            {
                // ToList materializes every mapped item before the using block disposes the
                // connection, so callers never enumerate against a closed connection. Rows keep
                // the batch's order: by resource, then offset, then hours descending. Effort is
                // taken from DemandHours, and the dynamic row members must match the column
                // aliases in the final SELECT.
                return connection
                    .Query(GetCommittedItemsQuery.ParseQueryForTempDb(resourceId, AlbezoEntity.Resource, true), parameters)
                    .Select(x => new ServiceSchedulerCommittedItem
                    {
                        Customer = x.Customer,
                        Project = x.Project,
                        Task = x.Task,
                        Manager = x.Manager,
                        Effort = x.DemandHours,
                        ResourceId = x.ResourceId,
                        EntityId = x.EntityId,
                        Offset = x.Offset,
                        EntityType = GetCpEntityType(x.Type)
                    }).ToList();
            }
        }
        #endregion
        #region Helpers

        /// <summary>
        /// Maps a three-letter type code to its AlbezoEntity value. Any code not listed, including
        /// an empty string, yields InvalidEntity. In this repository the join on sc.Type = 'PRJ'
        /// limits rows to that code, so results map to ServiceSchedulerProject.
        /// </summary>
        private static AlbezoEntity GetCpEntityType(string albezoEntity)
        {
            // This is the default kept for any code the switch does not match, since the switch
            // has no default branch.
            AlbezoEntity cp = AlbezoEntity.InvalidEntity;
            // ToUpper makes the match case-insensitive, so "prj" maps the same as "PRJ". A null
            // code would throw here rather than fall through to InvalidEntity.
            switch (albezoEntity.ToUpper())
            {
                case "PRJ":
                    cp = AlbezoEntity.ServiceSchedulerProject;
                    break;
                case "PRT":
                    cp = AlbezoEntity.ProjectRequest;
                    break;
                case "REQ":
                    cp = AlbezoEntity.ResourceRequest;
                    break;
                case "OPP":
                    cp = AlbezoEntity.Pipeline;
                    break;
                case "ENG":
                    cp = AlbezoEntity.Engagement;
                    break;
            }

            // Only a single value is returned per call, and the method reads no fields, which is
            // why it can stay static.
            return cp;
        }
        #endregion
    }
}
