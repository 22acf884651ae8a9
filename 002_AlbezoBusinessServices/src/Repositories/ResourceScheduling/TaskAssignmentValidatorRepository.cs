/*
 * Checks pending task-assignment changes held in resource-scheduling staging tables and returns
 * one model for each distinct failure found. One SQL batch fills a failures table variable through
 * successive checks: planned dates outside the project's fiscal periods, projects linked to an MSP
 * plan, and billing-office and engagement rules that require a projected resource or a task
 * resource request. Failures that come from dependency assignments, with no staging row ID, are
 * then mapped to a staging row through the task hierarchy. Get runs the batch under a suppressed
 * transaction scope and turns each distinct row into a ResourceDemandModel carrying ErrorCode and
 * FailureType attributes.
 */
using System;
using System.Collections.Generic;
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
    /// Holds only the connection provider; each Get call opens and disposes its own connection and
    /// keeps nothing between calls.
    /// </summary>
    public class TaskAssignmentValidatorRepository : ITaskAssignmentValidatorRepository
    {
        private const string ValidateTaskAssignments =
            @"BEGIN
    SET NOCOUNT ON;
    DECLARE @Update CHAR(1)= 'U', @Insert CHAR(1)= 'I', @Delete CHAR(1) = 'D', @Assignment CHAR(3)= 'PRJ', @NullID UNIQUEIDENTIFIER= '00000000-0000-0000-0000-000000000000', @PNDUnit CHAR(1), @Failure TINYINT= 0;
    DECLARE @MSPUpdateAssignment INT= 120, @MSPCreateeAssignment INT= 154, @NewResourceRequestRequired INT= 125, @UpdateResourceRequestRequired INT= 126, @FiscalPeriodOutside INT= 598;
    DECLARE @TempCount INT= 0, @Max INT= 0, @TaskIdentity INT;
    DECLARE @Failures TABLE
    (ID             INT IDENTITY,
    RSWID          INT DEFAULT 0,
    FailureType    TINYINT,
    ErrorCode      INT,
    ResourceId     UNIQUEIDENTIFIER,
    Name           NVARCHAR(255) DEFAULT '',
    EntityId       UNIQUEIDENTIFIER DEFAULT '00000000-0000-0000-0000-000000000000',
    ParentEntityId UNIQUEIDENTIFIER DEFAULT '00000000-0000-0000-0000-000000000000',
    EntityType     VARCHAR(3)
    );
    DECLARE @RequestRestrictions TABLE
    (EngagementId             UNIQUEIDENTIFIER,
    ProjectId                UNIQUEIDENTIFIER,
    TaskRequest              BIT DEFAULT 0x0,
    ProjectedResourceRequest BIT DEFAULT 0x0
    );
    SELECT @PNDUnit = PNDUnit
    FROM [~RSWSettings] WITH (NOlOCK);
    INSERT INTO @Failures
    (RSWID,
    FailureType,
    ErrorCode,
    ResourceId,
    EntityId,
    ParentEntityId,
    EntityType
    )
        SELECT CASE
                    WHEN rdi.UserAction = @Update
                    THEN rdi.ID
                    ELSE 0
                END,
                @Failure,
                @FiscalPeriodOutside,
                rdi.Resource_Name_Id,
                rdi.Item_Name_Id,
                rdi.Entity_Name_Id,
                @Assignment
        FROM [~ResourceDemandItems] rdi WITH (NOLOCK)
                INNER JOIN ProjectFiscalOffice po WITH (NOLOCK) ON rdi.Entity_Name_Id = po.ProjectId
                OUTER APPLY
        (
            SELECT MIN(StartDate) MinDate,
                    MAX(EndDate) MaxDate
            FROM FiscalPeriod fp WITH (NOLOCK)
            WHERE fp.BillingOfficeId = po.FPBillingOfficeId
                    AND fp.Deleted = 0x0
        ) tt
        WHERE rdi.EntityType = @Assignment
                AND rdi.SystemAction <> @Delete
                AND rdi.UserAction IN (@Insert, @Update)
                AND (tt.MinDate IS NULL
                    OR tt.MaxDate IS NULL
                    OR rdi.Item_PlannedStart < tt.MinDate
                    OR rdi.Item_PlannedFinish > tt.MaxDate);
    INSERT INTO @Failures
    (RSWID,
    FailureType,
    ErrorCode,
    ResourceId,
    EntityId,
    ParentEntityId,
    EntityType
    )
        SELECT CASE
                    WHEN rdi.UserAction = @Update
                    THEN rdi.ID
                    ELSE 0
                END,
                @Failure,
                CASE
                    WHEN rdi.UserAction = @Update
                    THEN @MSPUpdateAssignment
                    ELSE @MSPCreateeAssignment
                END,
                rdi.Resource_Name_Id,
                rdi.Item_Name_Id,
                rdi.Entity_Name_Id,
                @Assignment
        FROM [~ResourceDemandItems] rdi WITH (NOLOCK)
                INNER JOIN Project p WITH (NOLOCK) ON p.ProjectId = rdi.Entity_Name_Id
                                                    AND ISNULL(p.MSP_ProjectId, 0) <> 0
        WHERE rdi.EntityType = @Assignment
                AND rdi.SystemAction <> @Delete
                AND rdi.UserAction IN (@Insert, @Update);
    INSERT INTO @RequestRestrictions
    (EngagementId,
    ProjectId,
    TaskRequest,
    ProjectedResourceRequest
    )
        SELECT p.EngagementId,
                p.ProjectId,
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
        FROM
        (
            SELECT rdi.Entity_Name_Id ProjectId
            FROM [~ResourceDemandItems] rdi WITH (NOLOCK)
            WHERE EntityTYpe = @Assignment
                    AND SystemAction <> @Delete
                    AND (UserAction = @Update
                        OR UserAction = @Insert)
            UNION
            SELECT t.ProjectId
            FROM [~RSWDependencyAssignments] rda WITH (NOLOCK)
                    INNER JOIN Tasks t WITH (NOLOCK) ON rda.Taskid = t.Taskid
            WHERE rda.Changed = 0x1
        ) t
        INNER JOIN Project p WITH (NOLOCK) ON t.ProjectId = p.ProjectId
        INNER JOIN Engagement e WITH (NOLOCK) ON e.EngagementId = p.EngagementId
        INNER JOIN BillingOfficeInvoiceDefaults bo WITH (NOLOCK) ON bo.BillingOfficeId = e.BillingOfficeId;
    IF EXISTS
    (
        SELECT TOP 1 1
        FROM @RequestRestrictions
        WHERE ProjectedResourceRequest = 0x1
    )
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
                SELECT CASE
                            WHEN rdi.UserAction = @Update
                            THEN rdi.ID
                            ELSE 0
                        END,
                        @Failure,
                        @NewResourceRequestRequired,
                        rdi.Resource_Name_Id,
                        rdi.Item_Name_Id,
                        rdi.Entity_Name_Id,
                        @Assignment
                FROM [~ResourceDemandItems] rdi WITH (NOLOCK)
                        INNER JOIN @RequestRestrictions rr ON rr.ProjectId = rdi.Entity_Name_Id
                                                            AND rr.ProjectedResourceRequest = 0x1
                        INNER JOIN ErrorCodes er WITH (NOLOCK) ON ErrorCode = @NewResourceRequestRequired
                        LEFT JOIN Resources r WITH (NOLOCK) ON r.ResourceId = rdi.Resource_Name_Id
                WHERE rdi.EntityType = @Assignment
                        AND rdi.SystemAction <> @Delete
                        AND rdi.UserAction IN (@Insert, @Update)
                        AND ISNULL(r.ExemptFromResRequest, 0x0) = 0x0
                        AND NOT EXISTS
                (
                    SELECT TOP 1 1
                    FROM ProjectedResources pr WITH (NOLOCK)
                    WHERE pr.EngagementId = rr.EngagementId
                            AND pr.ResourceId = rdi.Resource_Name_Id
                );
        END;
    IF EXISTS
    (
        SELECT TOP 1 1
        FROM @RequestRestrictions
        WHERE TaskRequest = 0x1
    )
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
                SELECT CASE
                            WHEN rdi.UserAction = @Update
                            THEN rdi.ID
                            ELSE 0
                        END,
                        @Failure,
                        CASE
                            WHEN rdi.UserAction = @Update
                            THEN @UpdateResourceRequestRequired
                            ELSE @NewResourceRequestRequired
                        END,
                        rdi.Resource_Name_Id,
                        rdi.Item_Name_Id,
                        rdi.Entity_Name_Id,
                        @Assignment
                FROM [~ResourceDemandItems] rdi WITH (NOLOCK)
                        INNER JOIN @RequestRestrictions rr ON rr.ProjectId = rdi.Entity_Name_Id
                                                            AND rr.TaskRequest = 0x1
                        INNER JOIN ErrorCodes er WITH (NOLOCK) ON ErrorCode = CASE
                                                                                WHEN rdi.UserAction = @Update
                                                                                THEN @UpdateResourceRequestRequired
                                                                                ELSE @NewResourceRequestRequired
                                                                            END
                        LEFT JOIN Resources r WITH (NOLOCK) ON r.ResourceId = rdi.Resource_Name_Id
                WHERE rdi.EntityType = @Assignment
                        AND rdi.SystemAction <> @Delete
                        AND rdi.UserAction IN (@Insert, @Update)
                        AND ISNULL(r.ExemptFromResRequest, 0x0) = 0x0
                        AND NOT EXISTS
                (
                    SELECT TOP 1 1
                    FROM TaskAssignment ta WITH (NOLOCK)
                    WHERE ta.TaskId = rdi.TaskId
                            AND ta.ResourceId = rdi.Resource_Name_Id
                            AND ta.Deleted = 0x0
                            AND (CASE
                                    WHEN @PNDUnit = 'H'
                                    THEN ta.PlannedHours
                                    ELSE ta.PlannedDays
                                END = rdi.Item_PlannedHours
                                AND ta.PlannedStart = rdi.Item_PlannedStart
                                AND ta.PlannedFinish = rdi.Item_PlannedFinish)
                );
            INSERT INTO @Failures
            (RSWID,
            FailureType,
            ErrorCode,
            ResourceId,
            EntityId,
            ParentEntityId,
            EntityType
            )
                SELECT 0,
                        @Failure,
                        @UpdateResourceRequestRequired,
                        rdi.ResourceId,
                        rdi.AssignmentId,
                        ta.ProjectId,
                        @Assignment
                FROM [~RSWDependencyAssignments] rdi WITH (NOLOCK)
                        INNER JOIN TaskAssignment ta WITH (NOLOCK) ON ta.TaskAssignmentId = rdi.AssignmentId
                                                                    AND ta.Deleted = 0x0
                                                                    AND (ta.PlannedStart <> rdi.PlannedStart
                                                                        OR ta.PlannedFinish <> rdi.PlannedFinish)
                        INNER JOIN @RequestRestrictions rr ON rr.ProjectId = ta.ProjectId
                                                            AND rr.TaskRequest = 0x1
                        INNER JOIN ErrorCodes er WITH (NOLOCK) ON ErrorCode = @UpdateResourceRequestRequired
                        LEFT JOIN Resources r WITH (NOLOCK) ON r.ResourceId = rdi.ResourceId
                WHERE rdi.Changed = 0x1
                        AND ISNULL(r.ExemptFromResRequest, 0x0) = 0x0;
        END;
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
                    FROM [~RSWDependencyAssignments] dpa WITH (NOLOCK)
                        INNER JOIN Tasks t WITH (NOLOCK) ON dpa.TaskId = t.Taskid
                        INNER JOIN @Failures f ON f.EntityId = dpa.AssignmentId
                                                AND f.ID = @TempCount;
                    IF(@TaskIdentity IS NOT NULL)
                        BEGIN
                            UPDATE @Failures
                            SET
                                RSWID = tt3.ID,
                                EntityId = tt3.Item_Name_Id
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
                                INNER JOIN Tasks t WITH (NOLOCK) ON t.TaskId = tt.TaskId
                                INNER JOIN TaskRelation tr WITH (NOLOCK) ON tr.TaskIdentity = @TaskIdentity
                                                                            AND CHARINDEX('.'+CAST(t.TaskIdentity AS VARCHAR(100))+'.', '.'+tr.TaskStructure+'.') > 0
                                CROSS APPLY
                                (
                                    SELECT TOP 1 rdi.ID,
                                                rdi.Item_Name_Id
                                    FROM [~ResourceDemandItems] rdi WITH (NOLOCK)
                                    WHERE rdi.TasKid = t.TaskId ORDER BY UserAction DESC
                                ) tt2
                            ) tt3
                            WHERE f.ID = @TempCount;
                        END;
                    SET @TempCount = @TempCount + 1;
                END;
        END;
    SELECT DISTINCT
        RSWID Id,
        EntityId,
        FailureType,
        ErrorCode,
        Name
    FROM @Failures;
    SET NOCOUNT OFF;
END;";

        /// <summary>
        /// Set once by the constructor; Get uses it both for the transaction scope and for the
        /// connection.
        /// </summary>
        private readonly IConnectionProvider _connectionProvider;

        /// <summary>
        /// A null provider is rejected here, so Get can use the field without checking it again.
        /// </summary>
        public TaskAssignmentValidatorRepository(IConnectionProvider connectionProvider)
        {
            connectionProvider.ArgumentIsNotNull(nameof(connectionProvider));
            this._connectionProvider = connectionProvider;
        }

        /// <summary>
        /// Validates the staged changes tied to the context's ResourceId, which goes into
        /// ParseQueryForTempDb together with the task-assignment entity and true before the SQL
        /// runs. An empty list means no check produced a failure. In each model, Id is the staging
        /// row ID for updated rows and for rows the hierarchy step could map, and 0 otherwise.
        /// EntityId is the failing assignment, or the mapped staging item.
        /// </summary>
        public IEnumerable<ResourceDemandModel> Get(IExecutionContext executionContext)
        {
            // Checked first because the very next line reads ResourceId from the context.
            executionContext.ArgumentIsNotNull(nameof(executionContext));

            // default(Guid) is rejected because the resource id is the only caller value used to
            // prepare the query text.
            if (executionContext.ResourceId == default(Guid))
            {
                // The parameter name given is that of the context property, not one of Get's own
                // arguments.
                throw new ArgumentOutOfRangeException("ResourceId");
            }

            // Suppress runs the query outside any ambient transaction the caller has open, and
            // async flow is not carried into the scope. The batch writes only to its own table
            // variables and reads with NOLOCK, so it needs no enlistment. The connection is
            // disposed before the scope because the usings unwind in reverse order.
            using (this._connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
            {
                // Each call gets its own connection, and it is disposed on return or on an
                // exception.
                using (var connection = this._connectionProvider.GetConnection())
                {
                    // Rows come back dynamic, so x.Id, x.EntityId, x.ErrorCode and x.FailureType
                    // bind to the batch's final SELECT aliases by name. The Name column is also
                    // selected but is never mapped. ErrorCode is INT and FailureType is TINYINT,
                    // and both are cast to int so the Attributes dictionary holds one value type
                    // under the keys "ErrorCode" and "FailureType". For example, a row with Id 0
                    // and ErrorCode @NewResourceRequestRequired becomes a model with Id 0 and that
                    // code in Attributes. ToList materialises the results while the connection is
                    // still open. Returning the lazy Select instead would enumerate it only after
                    // the connection had been disposed.
                    return connection
                        .Query(
                            ValidateTaskAssignments
                                .ParseQueryForTempDb(
                                    executionContext.ResourceId,
                                    AlbezoEntity.TaskAssignment,
                                    true))
                        .Select(
                            x => new ResourceDemandModel
                            {
                                Id = x.Id,
                                EntityId = x.EntityId,
                                Attributes = { { nameof(x.ErrorCode), (int)x.ErrorCode }, { nameof(x.FailureType), (int)x.FailureType } }
                            })
                        .ToList();
                }
            }
        }
    }
}
