/*
 * Checks pending engagement demand items against resource-request restrictions and returns the
 * failures as ResourceDemandModel objects. Get first rejects a missing context or an unset
 * ResourceId. It then prepares one SQL batch with ParseQueryForTempDb and runs it on a connection
 * opened outside any ambient transaction. Each result row is mapped to a model that carries the
 * row id, the entity id, the error code and the failure type. The batch only yields rows for
 * engagements that restrict resource requests; otherwise it returns an empty set.
 */
using System;
using System.Collections.Generic;
using System.Dynamic;
using System.Linq;
using Albezo.CommonServices;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.ResourceScheduling;
using Dapper;

namespace Albezo.BusinessServices.Repositories.ResourceScheduling
{
    /// <summary>
    /// Class ProjectedResourceValidatorRepository.
    /// </summary>
    /// <seealso cref="Albezo.BusinessServices.Repositories.ResourceScheduling.IProjectedResourceValidatorRepository" />
    public class ProjectedResourceValidatorRepository : IProjectedResourceValidatorRepository
    {
        #region Private Member Attributes

        /// <summary>
        /// The connection provider
        /// </summary>
        private readonly IConnectionProvider _connectionProvider;

        /// <summary>
        /// The validate projected resources
        /// </summary>
        private const string ValidateProjectedResources = @"BEGIN
    SET NOCOUNT ON;
    DECLARE @Update CHAR(1)= 'U', @Insert CHAR(1)= 'I', @Delete CHAR(1) = 'D', @Engagement CHAR(3)= 'ENG', @PNDUnit CHAR(1), @NullID UNIQUEIDENTIFIER= '00000000-0000-0000-0000-000000000000', @Failure TINYINT= 0;
    DECLARE @NewResourceRequestRequired INT= 125, @UpdateResourceRequestRequired INT= 126;
    DECLARE @RequestRestrictions TABLE
    (EngagementId             UNIQUEIDENTIFIER,
    ProjectedResourceRequest BIT DEFAULT 0x0
    );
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
    INSERT INTO @RequestRestrictions
    (EngagementId,
    ProjectedResourceRequest
    )
        SELECT DISTINCT
                e.EngagementId,
                0x1
        FROM [~ResourceDemandItems] rdi WITH (NOLOCK)
                INNER JOIN Engagement e WITH (NOLOCK) ON rdi.Entity_Name_Id = e.EngagementId
                INNER JOIN BillingOfficeInvoiceDefaults bo WITH (NOLOCK) ON bo.BillingOfficeId = e.BillingOfficeId
                                                                            AND bo.RestrictTaskAssignments = 0x1
                                                                            AND e.AllowTaskResourceRequest = 0x0
                                                                            AND e.AllowPrjResourceRequest = 0x0
                                                                            AND (e.OverrideTaskRestriction = 0x0
                                                                                OR bo.AllowOverrideTaskRestriction = 0x0)
        WHERE EntityType = @Engagement
                AND SystemAction <> @Delete
                AND (UserAction = @Update
                    OR UserAction = @Insert);
    IF EXISTS
    (
        SELECT TOP 1 1
        FROM @RequestRestrictions
    ) 
    --- Begin check for projected resource resource request 
        BEGIN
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
                        @UpdateResourceRequestRequired,
                        rdi.Resource_Name_Id,
                        rdi.Item_Name_Id,
                        rdi.Entity_Name_Id,
                        @Engagement
                FROM [~ResourceDemandItems] rdi WITH (NOLOCK)
                        INNER JOIN ProjectedResources pr WITH (NOLOCK) ON Item_Name_Id = pr.ProjectedResourceId
                                                                        AND ((@PNDUnit = 'H'
                                                                                AND pr.EstimatedHours <> rdi.Item_PlannedHours)
                                                                            OR (@PNDUnit = 'D'
                                                                                AND pr.EstimatedDays <> rdi.Item_PlannedHours)
                                                                            OR pr.StartDate <> rdi.Item_PlannedStart
                                                                            OR pr.FinishDate <> rdi.Item_PlannedFinish)
                        INNER JOIN @RequestRestrictions rr ON rr.EngagementId = rdi.Entity_Name_Id
                        INNER JOIN ErrorCodes er WITH (NOLOCK) ON ErrorCode = @UpdateResourceRequestRequired
                        LEFT JOIN Resources r WITH (NOLOCK) ON r.ResourceId = rdi.Resource_Name_Id
                WHERE rdi.UserAction = @Update
                        AND rdi.SystemAction <> @Delete
                        AND rdi.EntityType = @Engagement
                        AND rdi.Item_ResourceRequestNumber_Id <> @NULLID
                        AND ISNULL(r.ExemptFromResRequest, 0x0) = 0x0;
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
                        @Engagement
                FROM [~ResourceDemandItems] rdi WITH (NOLOCK)
                        INNER JOIN @RequestRestrictions rr ON rr.EngagementId = rdi.Entity_Name_Id
                        LEFT JOIN [~ResourceDemandItems] rdior WITH (NOLOCK) ON rdior.Item_Name_Id = rdi.OriginalItem_Name_Id
                        INNER JOIN ErrorCodes er WITH (NOLOCK) ON ErrorCode = @NewResourceRequestRequired
                        LEFT JOIN Resources r WITH (NOLOCK) ON r.ResourceId = rdi.Resource_Name_Id
                WHERE rdi.UserAction = @Insert
                        AND rdi.SystemAction <> @Delete
                        AND rdi.EntityType = @Engagement
                        AND ISNULL(r.ExemptFromResRequest, 0x0) = 0x0;
        END; 
    -- End check for project team resource  request 
    SELECT DISTINCT  RSWID Id,
        EntityId,
        FailureType,
        ErrorCode,
        Name
    FROM @Failures;
    SET NOCOUNT OFF;
END;";

        #endregion

        #region ctor

        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectedResourceValidatorRepository" /> class.
        /// </summary>
        /// <param name="connectionProvider">The connection provider.</param>
        public ProjectedResourceValidatorRepository(IConnectionProvider connectionProvider)
        {
            // A null provider is rejected here, so Get can use it without further checks.
            connectionProvider.ArgumentIsNotNull(nameof(connectionProvider));
            _connectionProvider = connectionProvider;
        }
        #endregion

        #region Public Methods
        /// <summary>
        /// Gets the specified execution context.
        /// </summary>
        /// <param name="executionContext">The execution context.</param>
        /// <returns>IEnumerable&lt;ResourceDemandModel&gt;.</returns>
        /// <exception cref="ArgumentOutOfRangeException"></exception>
        public IEnumerable<ResourceDemandModel> Get(IExecutionContext executionContext)
        {
            executionContext.ArgumentIsNotNull(nameof(executionContext));
            // The guards run before any connection is opened. An unset (default Guid) ResourceId
            // raises ArgumentOutOfRangeException naming ResourceId, because the id is passed into
            // ParseQueryForTempDb to prepare the query text.
            if (executionContext.ResourceId == default(Guid))
            {
                throw new ArgumentOutOfRangeException(nameof(executionContext.ResourceId));
            }
            // Both the scope and its async flow use Suppress, so this read does not enlist in a
            // transaction the caller may have open.
            using (_connectionProvider.CreateTransactionScope(System.Transactions.TransactionScopeOption.Suppress,
                System.Transactions.TransactionScopeAsyncFlowOption.Suppress))
            {
                // Results are materialized with ToList inside this block, before the connection is
                // disposed.
                using (var dbConnection = _connectionProvider.GetConnection())
                {
                    // The batch first collects distinct engagements that have ENG items inserted
                    // or updated by the user and not system-deleted. Each must have a billing
                    // office with RestrictTaskAssignments set, allow neither task nor project
                    // resource requests, and have a restriction that cannot be overridden
                    // (engagement override off, or office override disallowed). If none qualify,
                    // the checks are skipped and an empty set comes back. Otherwise, updated items
                    // get code 126 when their projected resource differs in start, finish, or
                    // hours or days (per PNDUnit 'H' or 'D') and their request number is not
                    // @NullID. Inserted items on those engagements get code 125.
                    var dtos = dbConnection.Query(ValidateProjectedResources.ParseQueryForTempDb(executionContext.ResourceId, AlbezoEntity.ResourceScheduling)).ToList();
                    // A failure row is only produced when ErrorCodes holds the matching code.
                    // Resources marked ExemptFromResRequest are left out, while items with no
                    // Resources row count as not exempt. SELECT DISTINCT collapses duplicate
                    // failures. Each row maps to a model whose Id is the demand item ID for
                    // updates and 0 for inserts. The Attributes initializer adds to the collection
                    // the model already holds. The int casts turn the dynamic values into ints
                    // (FailureType is TINYINT and always 0 here). Example: an updated item with ID
                    // 42 gives Id 42, ErrorCode 126 and FailureType 0.
                    return dtos.Select(x => new ResourceDemandModel()
                    {
                        Id = x.Id,
                        EntityId = x.EntityId,
                        Attributes = { { "ErrorCode", (int)x.ErrorCode }, { "FailureType", (int)x.FailureType } }
                    }).ToList();
                }
            }
        }
        #endregion
    }
}
