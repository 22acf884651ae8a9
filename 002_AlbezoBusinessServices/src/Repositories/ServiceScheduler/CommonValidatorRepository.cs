/*
 * Runs one batched SQL validation over a resource's pending service scheduler changes and turns
 * each result row into a ServiceSchedulerItemModel. Get checks the execution context and opens a
 * connection inside a transaction scope requested with Suppress options. It passes the query text
 * through TempDbUtility and executes it with Dapper, binding the context's ResourceId to
 * @ResourceId. The SQL gathers changed items and nearby existing ones into table variables,
 * records an error row for each rule an item breaks, and returns the changed items left-joined to
 * their errors. The C# projection copies the identifiers and adds only those error columns whose
 * values are present and of the expected type.
 */
namespace Albezo.BusinessServices.Repositories.ServiceScheduler
{
    using Albezo.WebApi.Models.ServiceScheduler;
    using Dapper;
    using Albezo.CommonServices.Extensions;
    using Albezo.CommonServices.Framework;
    using Albezo.CommonServices;
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Transactions;

    /// <summary>
    /// Fetches data from the database and initializes the <see cref="ICommonValidatorRepository"/>.
    /// </summary>
    public class CommonValidatorRepository : ICommonValidatorRepository
    {
        /// <summary>
        /// Supplies both the transaction scope and the connection used by Get; it is set once in
        /// the constructor and never replaced.
        /// </summary>
        private readonly IConnectionProvider _connectionProvider;
        #region Constructor
        /// <summary>
        /// Initializes a new instance of the <see cref="CommonValidatorRepository"/> class.
        /// </summary>
        /// <param name="connectionProvider">The connection provider.</param>
        public CommonValidatorRepository(IConnectionProvider connectionProvider)
        {
            // The provider is checked before it is stored, so Get uses the field without a null
            // check of its own.
            connectionProvider.ArgumentIsNotNull(nameof(connectionProvider));
            _connectionProvider = connectionProvider;
        }
        #endregion Constructor
        /// <summary>
        /// Gets the common validation.
        /// </summary>
        /// <param name="executionContext">The execution context.</param>
        /// <returns>
        /// The collection of service scheduler models.
        /// </returns>
        /// <exception cref="ArgumentOutOfRangeException">
        /// ResourceId
        /// </exception>
        public IEnumerable<ServiceSchedulerItemModel> Get(IExecutionContext executionContext)
        {
            executionContext.ArgumentIsNotNull(nameof(executionContext));
            // An empty Guid is rejected because the query grants edit access by matching
            // @ResourceId against ManageMember, project co-manage workgroups and billing office
            // co-manage tables, using non-historical workgroup membership only; the exception
            // names the model's ResourceId property rather than the context's.
            if (executionContext.ResourceId == default(Guid))
            {
                throw new ArgumentOutOfRangeException(nameof(ServiceSchedulerItemModel.ResourceId));
            }
            // The connection is obtained inside the scope and disposed before it, since the using
            // blocks nest in that order.
            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
            using (var connection = _connectionProvider.GetConnection())
            {
                // The constant is passed through TempDbUtility together with the resource id, the
                // validator entity and true before it runs, and the anonymous object supplies
                // @ResourceId. Rows come back as dynamic objects, so every column access below is
                // resolved by name at run time.
                var rawData = connection.Query(TempDbUtility.ParseQueryForTempDb(CommonValidationQuery, executionContext.ResourceId, AlbezoEntity.ServiceSchedulerValidator, true), param: new { executionContext.ResourceId });
                // The final SELECT left-joins @Errors, so a changed item with two errors yields
                // two models, and an item with none yields one model without error attributes.
                // ToList builds the whole list while the connection is still open.
                var result = rawData.
                    Select(x =>
                    {
                        // EntityId carries the task assignment and ParentId its task, so callers
                        // can relate each error back to an assignment.
                        var item = new ServiceSchedulerItemModel
                        {
                            EntityId = x.TaskAssignmentId,
                            ParentId = x.TaskId,
                            ResourceId = x.ResourceId
                        };
                        // Each guard checks both null and the runtime type, so a NULL coming from
                        // the left join, or a value of another type, is skipped rather than cast.
                        if (x.Id != null && x.Id is Guid)
                        {
                            // Id comes from the change table, because only its rows have Changed
                            // set and the final SELECT returns nothing else.
                            item.Attributes.Add("Id", x.Id);
                        }
                        // ErrorCode -4510 (@NoEditAcces) marks a changed item that the resource
                        // can neither manage nor co-manage through a project, a workgroup or a
                        // billing office.
                        if (x.ErrorCode != null && x.ErrorCode is int)
                        {
                            // ErrorCode -4503 (@AppoitmentSameTaskOverlapped) marks inserted or
                            // updated items that overlap another non-deleted item of the same
                            // resource, task and day. The one-minute trims let 9:00–10:00 and
                            // 10:00–11:00 touch without overlapping, and ISNULL with NEWID keeps
                            // rows with a null Id from matching.
                            item.Attributes.Add("ErrorCode", (int)x.ErrorCode);
                        }
                        // The remaining codes, -4504, -4505 and -4506, flag changed items whose
                        // task belongs to a project with the scheduler disabled, whose project is
                        // missing or deleted, or whose task is missing or deleted.
                        if (x.FailureType != null && x.FailureType is int)
                        {
                            // FailureType is @Failure (0) for every rule that the query writes.
                            item.Attributes.Add("FailureType", (int)x.FailureType);
                        }
                        // Name is added only when the column yields a non-empty string, and the
                        // cast is applied only after that check.
                        if (!string.IsNullOrEmpty(x.Name))
                        {
                            item.Attributes.Add("Name", (string)x.Name);
                        }
                        // utcOffset is the number of days from the settings' UTCOffsetDate to the
                        // item's DemandDate. For a DemandDate three days later it is 3, and it can
                        // be negative for earlier dates; the query also uses it to join each error
                        // to the item of the same day.
                        if (x.utcOffset != null && x.utcOffset is int)
                        {
                            item.Attributes.Add("utcOffset", (int)x.utcOffset);
                        }
                        // The item is returned even without attributes, so changed items that pass
                        // every rule still appear in the result.
                        return item;
                    }).ToList();

                // Returning from inside the using blocks still disposes the connection and the
                // scope, and the list needs neither of them.
                return result;
            }
        }

        private const string CommonValidationQuery = @"
BEGIN
    SET NOCOUNT ON;
    DECLARE @AppoitmentSameTaskOverlapped INT= -4503, @IsNotTimeBasedProject INT= -4504, @ProjectDeleted INT= -4505, @TaskDeleted INT= -4506, @NoEditAcces INT= -4510, @Failure TINYINT= 0, @Warning TINYINT= 1, @UTCOffsetDate DATE=
    (
        SELECT UTCOffsetDate
        FROM [~ServiceSchedulerSettings] WITH(NOLOCK)
    );
    DECLARE @Items TABLE
    (Id               UNIQUEIDENTIFIER, 
     ResourceId       UNIQUEIDENTIFIER, 
     TaskAssignmentId UNIQUEIDENTIFIER, 
     TaskId           UNIQUEIDENTIFIER, 
     ProjectId        UNIQUEIDENTIFIER, 
     EngagementId     UNIQUEIDENTIFIER, 
     DemandDate       DATE, 
     StartTime        DATETIME, 
     EndTime          DATETIME, 
     Changed          BIT DEFAULT 0x0, 
     UserAction       CHAR(1) DEFAULT '', 
     Editable         BIT DEFAULT 0x0
    );
    DECLARE @Resources TABLE
    (ResourceId UNIQUEIDENTIFIER, 
     MinDate    DATETIME, 
     MaxDate    DATETIME
    );
    DECLARE @Errors TABLE
    (ResourceId       UNIQUEIDENTIFIER, 
     TaskAssignmentId UNIQUEIDENTIFIER, 
     utcOffset        INT, 
     FailureType      INT DEFAULT 0, 
     ErrorCode        INT DEFAULT 0
    );
    INSERT INTO @Items
    (Id, 
     ResourceId, 
     TaskAssignmentId, 
     TaskId, 
     ProjectId, 
     EngagementId, 
     DemandDate, 
     StartTime, 
     EndTime, 
     Changed, 
     UserAction
    )
           SELECT sta.Id, 
                  sta.ResourceId, 
                  sta.TaskAssignmentId, 
                  sta.TaskId, 
                  t.ProjectId, 
                  t.EngagementId, 
                  sta.DemandDate, 
                  sta.StartTime, 
                  sta.EndTime, 
                  0x1, 
                  sta.UserAction
           FROM [~ServiceSchedulerTaskAssignmentsDistributionChange] sta WITH(NOLOCK)
                INNER JOIN Tasks t WITH(NOLOCK) ON sta.TaskId = t.TaskId;
    INSERT INTO @Resources
    (ResourceId, 
     MinDate, 
     MaxDate
    )
           SELECT rr.ResourceId, 
                  rr.MINDate, 
                  rr.MAXDATE
           FROM
           (
               SELECT c.ResourceId, 
                      DATEADD(dd, -1, MIN(c.DemandDate)) MINDate, 
                      DATEADD(dd, 1, MAX(c.DemandDate)) MAXDATE
               FROM @Items c
               WHERE c.UserAction <> 'D'
               GROUP BY c.ResourceId
           ) rr;
    INSERT INTO @Items
    (ResourceId, 
     TaskAssignmentId, 
     TaskId, 
     ProjectId, 
     EngagementId, 
     DemandDate, 
     StartTime, 
     EndTime
    )
           SELECT ta.ResourceId, 
                  ta.TaskAssignmentId, 
                  ta.TaskId, 
                  p.ProjectId, 
                  p.EngagementId, 
                  dbo.F_DROPTIME(dd.UTCStartTime), 
                  dd.UTCStartTime, 
                  dd.UTCEndTime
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
               FROM @Items i
                    INNER JOIN [~ServiceSchedulerTaskAssignmentsDistribution] sta WITH(NOLOCK) ON i.Id = sta.Id
               WHERE sta.TaskAssignmentId = ta.TaskAssignmentId
                     AND sta.StartTime = dd.UTCStartTime
           );

    --- edit access 
    UPDATE @Items
      SET 
          Editable = 0x1
    FROM @Items i
    WHERE i.Changed = 0x1
          AND (EXISTS
    (
        SELECT TOP 1 1
        FROM ManageMember m WITH(NOLOCK)
        WHERE m.ProjectId = i.ProjectId
              AND m.ResourceId = @ResourceId
    )
               OR EXISTS
    (
        SELECT TOP 1 1
        FROM ProjectComanageMember com WITH(NOLOCK)
             INNER JOIN WorkgroupMember wm WITH(NOLOCK) ON wm.WorkgroupId = com.WorkgroupId
                                                           AND com.ResourceId = @ResourceId
                                                           AND wm.ResourceId = @ResourceId
                                                           AND wm.Historical = 0x00
                                                           AND com.ProjectId = i.ProjectId
    )
        OR EXISTS
    (
        SELECT TOP 1 1
        FROM Engagement e WITH(NOLOCK)
             INNER JOIN BOCoManageRes bo WITH(NOLOCK) ON bo.BillingOfficeId = e.BillingOfficeId
             INNER JOIN WorkgroupMember wm WITH(NOLOCK) ON wm.ResourceId = bo.ResourceId
                                                           AND wm.ResourceId = @ResourceId
                                                           AND wm.Historical = 0x00
                                                           AND e.EngagementId = i.EngagementId
    )
        OR EXISTS
    (
        SELECT TOP 1 1
        FROM Engagement e WITH(NOLOCK)
             INNER JOIN BOCoManageWkgrp bow WITH(NOLOCK) ON bow.BillingOfficeId = e.BillingOfficeId
             INNER JOIN WorkgroupMember wm WITH(NOLOCK) ON wm.WorkgroupId = bow.WorkgroupId
                                                           AND wm.ResourceId = @ResourceId
                                                           AND wm.Historical = 0x00
                                                           AND e.EngagementId = i.EngagementId
    ));
    INSERT INTO @Errors
    (ResourceId, 
     TaskAssignmentId, 
     utcOffset, 
     FailureType, 
     ErrorCode
    )
           SELECT i.ResourceId, 
                  i.TaskAssignmentId, 
                  DATEDIFF(dd, @UTCOffsetDate, i.DemandDate), 
                  @Failure, 
                  @NoEditAcces
           FROM @Items i
           WHERE i.Changed = 0x1
                 AND i.Editable = 0x0;

    -- item overlap warning 
    INSERT INTO @Errors
    (ResourceId, 
     TaskAssignmentId, 
     utcOffset, 
     FailureType, 
     ErrorCode
    )
           SELECT i.ResourceId, 
                  i.TaskAssignmentId, 
                  DATEDIFF(dd, @UTCOffsetDate, i.DemandDate), 
                  @Failure, 
                  @AppoitmentSameTaskOverlapped
           FROM @Items i
           WHERE i.UserAction IN('I', 'U')
           AND EXISTS
           (
               SELECT TOP 1 1
               FROM @Items i2
               WHERE i2.UserAction <> 'D'
                     AND i.ResourceId = i2.ResourceId
                     AND i.TaskId = i2.TaskId
                     AND i.DemandDate = i2.DemandDate
                     AND i.ID <> ISNULL(i2.ID, NEWID())
                     AND ((DATEADD(mi, 1, i.StartTime) BETWEEN i2.StartTime AND i2.EndTime)
                          OR (DATEADD(mi, -1, i.EndTime) BETWEEN i2.StartTime AND i2.EndTime)
                          OR (DATEADD(mi, -1, i2.EndTime) BETWEEN i.StartTime AND i.EndTime))
           );

    -- Is Not Time Based Project
    INSERT INTO @Errors
    (ResourceId, 
     TaskAssignmentId, 
     utcOffset, 
     FailureType, 
     ErrorCode
    )
           SELECT i.ResourceId, 
                  i.TaskAssignmentId, 
                  DATEDIFF(dd, @UTCOffsetDate, i.DemandDate), 
                  @Failure, 
                  @IsNotTimeBasedProject
           FROM @Items i
                INNER JOIN Tasks t WITH(NOLOCK) ON i.TaskId = t.TaskId
                                                   AND t.Deleted = 0x0
                INNER JOIN Project p WITH(NOLOCK) ON t.ProjectId = p.ProjectId
                                                     AND p.ServiceSchedulerEnabled = 0x0
           WHERE i.Changed = 0x1;

    -- Project Deleted 
    INSERT INTO @Errors
    (ResourceId, 
     TaskAssignmentId, 
     utcOffset, 
     FailureType, 
     ErrorCode
    )
           SELECT i.ResourceId, 
                  i.TaskAssignmentId, 
                  DATEDIFF(dd, @UTCOffsetDate, i.DemandDate), 
                  @Failure, 
                  @ProjectDeleted
           FROM @Items i
                INNER JOIN Tasks t WITH(NOLOCK) ON i.TaskId = t.TaskId
                                                   AND NOT EXISTS
           (
               SELECT TOP 1 1
               FROM Project p WITH(NOLOCK)
               WHERE t.ProjectId = p.ProjectId
                     AND p.Deleted = 0x0
           )
           WHERE i.Changed = 0x1;

    -- Task deleted 
    INSERT INTO @Errors
    (ResourceId, 
     TaskAssignmentId, 
     utcOffset, 
     FailureType, 
     ErrorCode
    )
           SELECT i.ResourceId, 
                  i.TaskAssignmentId, 
                  DATEDIFF(dd, @UTCOffsetDate, i.DemandDate), 
                  @Failure, 
                  @TaskDeleted
           FROM @Items i
           WHERE i.Changed = 0x1
                 AND NOT EXISTS
           (
               SELECT TOP 1 1
               FROM Tasks t WITH(NOLOCK)
               WHERE t.TaskId = i.TaskId
                     AND t.Deleted = 0x0
           );
    SELECT ta.Id, 
           ta.TaskId, 
           ta.TaskAssignmentId, 
           ta.ResourceId, 
           e.FailureType, 
           e.ErrorCode, 
           e.utcOffset
    FROM @Items ta
         LEFT JOIN @Errors e ON ta.TaskAssignmentId = e.TaskAssignmentId
                                AND e.utcOffset = DATEDIFF(dd, @UTCOffsetDate, ta.DemandDate)
    WHERE ta.Changed = 0x1;
    SET NOCOUNT OFF;
END;
";
    }
}
