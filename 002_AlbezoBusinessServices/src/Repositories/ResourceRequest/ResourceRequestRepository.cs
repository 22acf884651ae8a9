/*
 * Reads data about a single resource request: the caller's field access rules, the requested skill
 * tree and the current workflow status. Each method opens a transaction scope that suppresses any
 * ambient transaction, gets a fresh connection, runs one batch or stored procedure, and maps the
 * result sets into DTOs. The access and skill methods read several result sets from one
 * QueryMultiple reader, in the order the batch returns them. The skill method then nests
 * competencies under skills, and skills under categories, in memory. The workflow status method
 * returns one row or null.
 */
namespace Albezo.BusinessServices.Repositories.ResourceRequest
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading.Tasks;
    using Albezo.BusinessServices.Repositories.Resource;
    using Albezo.CommonServices.Framework;
    using Dapper;

    /// <summary>
    /// Represents a resource request data repository.
    /// </summary>
    public class ResourceRequestRepository : IResourceRequestRepository
    {
        private readonly IConnectionProvider _connectionProvider;

        private const string ResourceRequestSkillQuery = @"
DECLARE  @EntityId UNIQUEIDENTIFIER
SELECT @EntityId = (SELECT ProjectTeamId AS EntiyId
                    FROM   projectteam pt WITH (NOLOCK)
                           INNER JOIN ProjectedResourcesRequest prr WITH (NOLOCK)
                             ON prr.RequestId = pt.RequestID
                    WHERE  prr.requestid = @ResourceRequestId
                           AND pt.Deleted = 0x0
                    UNION ALL
                    SELECT ProjectedResourceID AS EntiyId
                    FROM   projectedresources pr WITH (NOLOCK)
                           INNER JOIN ProjectedResourcesRequest prr WITH (NOLOCK)
                             ON prr.RequestId = pr.RequestID
                    WHERE  prr.requestid = @ResourceRequestId
                    UNION ALL
                    SELECT TaskAssignmentId AS EntiyId
                    FROM   projectedresourcesrequest prr WITH (NOLOCK)
                           INNER JOIN taskassignment ta WITH (NOLOCK)
                             ON prr.RequestID = ta.RequestId
                    WHERE  prr.requestid = @ResourceRequestId
                           AND ta.Deleted = 0x0)
--Skill Category
SELECT DISTINCT s.Code AS SkillCategoryId,
                s.Name AS SkillCategoryName
FROM   ProjectedResourceCategory prc WITH (NOLOCK)
       INNER JOIN SkillCategory s WITH (NOLOCK)
         ON s.code = prc.CategoryCode
            AND s.deleted = 0x0
WHERE  prc.deleted = 0x0
       AND EntityId = @EntityId
UNION 
SELECT DISTINCT Skill.SkillCategoryCode AS SkillCategoryId,
                s.Name AS SkillCategoryName
FROM   Skill WITH (NOLOCK)
       JOIN projectedResourceSkill ps WITH (NOLOCK)
         ON ps.SkillCode = Skill.SkillCode
            AND Entityid = @EntityId
            AND ps.deleted = 0x0
       INNER JOIN SkillCategory s WITH (NOLOCK)
         ON Skill.SkillCategoryCode = s.Code
            AND s.deleted = 0x0
WHERE  Skill.deleted = 0x0
UNION 
SELECT DISTINCT Competency.SkillCategoryCode AS SkillCategoryId,
                s.Name AS SkillCategoryName
FROM   SkillCompetency Competency WITH (NOLOCK)
       INNER JOIN projectedResourceCompetency ps WITH (NOLOCK)
         ON ps.CompetencyCode = Competency.Code
            AND Entityid = @EntityId
            AND ps.deleted = 0x0
       INNER JOIN SkillCategory s WITH (NOLOCK)
         ON Competency.SkillCategoryCode = s.Code
            AND s.deleted = 0x0
       INNER JOIN Skill sk WITH (NOLOCK)
         ON Competency.SkillCode = sk.SkillCode
            AND sk.deleted = 0x0
WHERE  Competency.deleted = 0x0
ORDER BY SkillCategoryName
--Skill
SELECT DISTINCT Skill.SkillCategoryCode AS SkillCategoryId,
                s.Name AS SkillCategoryName,
                Skill.SkillCode AS SkillId,
                Skill.Name AS SkillName
FROM   Skill WITH (NOLOCK)
       JOIN projectedResourceSkill ps WITH (NOLOCK)
         ON ps.SkillCode = Skill.SkillCode
            AND Entityid = @EntityId
            AND ps.deleted = 0x0
       INNER JOIN SkillCategory s WITH (NOLOCK)
         ON Skill.SkillCategoryCode = s.Code
            AND s.deleted = 0x0
WHERE  Skill.deleted = 0x0
UNION 
SELECT DISTINCT Competency.SkillCategoryCode AS SkillCategoryId,
                s.Name AS SkillCategoryName,
                Competency.SkillCode AS SkillId,
                sk.Name AS SkillName
FROM   SkillCompetency Competency WITH (NOLOCK)
       INNER JOIN projectedResourceCompetency ps WITH (NOLOCK)
         ON ps.CompetencyCode = Competency.Code
            AND Entityid = @EntityId
            AND ps.deleted = 0x0
       INNER JOIN SkillCategory s WITH (NOLOCK)
         ON Competency.SkillCategoryCode = s.Code
            AND s.deleted = 0x0
       INNER JOIN Skill sk WITH (NOLOCK)
         ON Competency.SkillCode = sk.SkillCode
            AND sk.deleted = 0x0
WHERE  Competency.deleted = 0x0
ORDER BY SkillCategoryName,
         SkillName
--Competency
SELECT Competency.SkillCategoryCode AS SkillCategoryId,
       s.Name AS SkillCategoryName,
       Competency.SkillCode AS SkillId,
       sk.Name AS SkillName,
       Competency.Code AS CompetencyId,
       Competency.Name AS CompetencyName
FROM     SkillCompetency Competency WITH (NOLOCK)
         INNER JOIN projectedResourceCompetency ps WITH (NOLOCK)
           ON ps.CompetencyCode = Competency.Code
              AND Entityid = @EntityId
              AND ps.deleted = 0x0
         INNER JOIN SkillCategory s WITH (NOLOCK)
           ON Competency.SkillCategoryCode = s.Code
              AND s.deleted = 0x0
         INNER JOIN Skill sk WITH (NOLOCK)
           ON Competency.SkillCode = sk.SkillCode
              AND sk.deleted = 0x0
WHERE    Competency.deleted = 0x0
ORDER BY SkillCategoryName,
         SkillName,
         CompetencyName
";

        /// <summary>
        /// If the request has an incomplete workflow process instance, the query returns that
        /// instance's definition id, cast to text, and the definition's name. Otherwise the
        /// WFGetMatchingStateDefinition procedure picks a state definition, and the request's
        /// CurrentStatus is looked up among that definition's steps. Either way StatusId comes back
        /// as a string. The left join with ISNULL keeps one row for an existing request even when
        /// no step matches. The DECLARE assignment raises an error if the request has more than one
        /// incomplete instance.
        /// </summary>
        private readonly string ResourceRequestWorkflowStatus = @"
DECLARE @WFDefinitionProcessId UNIQUEIDENTIFIER = (SELECT WFDefinitionProcessId FROM WorkflowProcessInstance WITH(NOLOCK) WHERE EntityId = @ResourceRequestId AND Completed=0x0);

IF @WFDefinitionProcessId IS NOT NULL
BEGIN
    SELECT 
        CAST(WorkflowProcessDefinitionId AS NVARCHAR(36)) AS StatusId, 
        [Name] AS StatusName 
    FROM WorkflowProcessDefinition WITH(NOLOCK) 
    WHERE WorkflowProcessDefinitionId = @WFDefinitionProcessId;
END
ELSE
BEGIN
    --Get the State Definition
    DECLARE @WFStateDefinitionId AS UNIQUEIDENTIFIER;
    EXEC WFGetMatchingStateDefinition @ResourceRequestId, 'ResourceRequest', @WFStateDefinitionId OUT;

    SELECT 
        ISNULL(wss.Code, '') AS StatusId,
        ISNULL(wss.[Name], '') AS StatusName
    FROM ProjectedResourcesRequest prr WITH (NOLOCK)
        LEFT OUTER JOIN WorkflowStateStep wss WITH (NOLOCK) ON wss.code = prr.CurrentStatus
            AND wss.WorkflowStateDefinitionId = @WFStateDefinitionId 
        WHERE prr.RequestId = @ResourceRequestId;
END
";

        /// <summary>
        /// Initialize an instance of ResourceRequestRepository.
        /// </summary>
        /// <param name="connectionProvider">The connection provider.</param>
        public ResourceRequestRepository(IConnectionProvider connectionProvider)
        {
            // Failing here at construction lets the methods use the provider without their own
            // null checks.
            this._connectionProvider = connectionProvider ?? throw new ArgumentNullException(nameof(connectionProvider));
        }

        /// <summary>
        /// Gets the resource request access.
        /// </summary>
        /// <param name="executionContext">The execution context.</param>
        /// <param name="resourceRequestId">The resource request id.</param>
        /// <returns>The resource request access data.</returns>
        public async Task<ResourceRequestAccessDTO> GetResourceRequestAccessAsync(IExecutionContext executionContext, Guid resourceRequestId)
        {
            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }

            ResourceRequestAccessDTO resourceRequestAccessDTO = null;

            // Suppress runs the query outside any ambient transaction, and async flow lets the
            // scope follow the awaited call. The stored procedure receives the request id and the
            // caller's ResourceId from the execution context.
            using (this._connectionProvider.CreateTransactionScope(System.Transactions.TransactionScopeOption.Suppress, System.Transactions.TransactionScopeAsyncFlowOption.Enabled))
            using (var connection = this._connectionProvider.GetConnection())
            using (var result = await connection.QueryMultipleAsync(
                sql: "GetResourceRequestFieldsConfiguration",
                param: new { resourceRequestId = resourceRequestId, resourceId = executionContext.ResourceId },
                commandType: System.Data.CommandType.StoredProcedure).ConfigureAwait(false))
            {
                // First throws InvalidOperationException when the first result set is empty, so a
                // request with no access row surfaces as an exception. The result sets must be
                // read in order, and the field rules come second.
                resourceRequestAccessDTO = result.Read<ResourceRequestAccessDTO>(true).First();

                if (resourceRequestAccessDTO != null)
                {
                    // Each row gives one field's hidden and read-only flags for this caller.
                    resourceRequestAccessDTO.Fields = result.Read<ResourceRequestFieldAccessDTO>(true).ToList();
                }
            }

            return resourceRequestAccessDTO;
        }

        /// <summary>
        /// Get resource request skill.
        /// </summary>
        /// <param name="executionContext">The execution context.</param>
        /// <param name="resourceRequestId">The resource request id.</param>
        /// <returns>The resource request skill.</returns>
        public async Task<IEnumerable<ResourceRequestSkillCategoryDTO>> GetResourceRequestSkillAsync(IExecutionContext executionContext, Guid resourceRequestId)
        {
            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }

            List<ResourceRequestSkillCategoryDTO> resourceRequestSkillCategoryDTOs = null;

            // The whole batch runs on one connection under the same suppressed, async-flowing
            // scope, so @EntityId is shared by all three result sets.
            using (this._connectionProvider.CreateTransactionScope(System.Transactions.TransactionScopeOption.Suppress, System.Transactions.TransactionScopeAsyncFlowOption.Enabled))
            using (var connection = this._connectionProvider.GetConnection())
            using (var result = await connection.QueryMultipleAsync(
                sql: ResourceRequestSkillQuery,
                param: new { resourceRequestId = resourceRequestId, resourceId = executionContext.ResourceId })
                .ConfigureAwait(false))
            {
                // Categories come from direct category rows and from the categories of requested
                // skills and competencies. UNION removes repeats, so a category reached several
                // ways is listed once.
                List<ResourceRequestSkillCategoryDTO> resourceRequestSkillCategories = result.Read<ResourceRequestSkillCategoryDTO>(true).ToList();

                // When there are no categories, nothing more is read. Returning inside the using
                // blocks still disposes the reader, the connection and the scope.
                if (!resourceRequestSkillCategories.Any())
                {
                    return Enumerable.Empty<ResourceRequestSkillCategoryDTO>();
                }

                // If skills come back empty, resourceRequestSkillCategoryDTOs stays null and the
                // method returns an empty sequence. So categories found without any skill are not
                // returned at all.
                IList<ResourceRequestSkillDTO> resourceRequestSkills = result.Read<ResourceRequestSkillDTO>(true).ToList();

                if (resourceRequestSkills.Any())
                {
                    // Competencies are read only when skills exist; otherwise the third result set
                    // is left unread.
                    IList<CompetencyDTO> competencies = result.Read<CompetencyDTO>(true).ToList();

                    // Example: categories C1 and C2, skills S1 and S2 in C1, and competency K1
                    // under S1. The result is C1 holding S1 (with K1) and S2 (with an empty list),
                    // and C2 with an empty skill list. The Select changes and returns the same
                    // category objects.
                    resourceRequestSkillCategoryDTOs = resourceRequestSkillCategories
                    .Select(x =>
                    {
                        // Skills are matched to categories by SkillCategoryId, and this assignment
                        // replaces the list set by the initializer.
                        x.Skills = resourceRequestSkills.Where(y => y.SkillCategoryId == x.SkillCategoryId).ToList();

                        if (x.Skills.Any() && competencies.Any())
                        {
                            x.Skills = x.Skills.Select(s =>
                            {
                                // Competencies are matched by SkillId only. When no competency
                                // rows exist at all, this block is skipped and each skill keeps
                                // the empty list set by its initializer.
                                s.Competencies = competencies.Where(y => y.SkillId == s.SkillId).ToList();

                                return s;
                            }).ToList();
                        }

                        return x;
                    }).ToList();
                }
            }

            // ToList copies the list, and the null case covers requests where no skills were
            // found.
            return resourceRequestSkillCategoryDTOs?.ToList() ?? Enumerable.Empty<ResourceRequestSkillCategoryDTO>();
        }

        /// <summary>
        /// Get the resource request workflow status
        /// </summary>
        /// <param name="resourceRequestId">The resource request id.</param>
        /// <returns>The resource request workflows status.</returns>
        public async Task<ResourceRequestWorkflowStatusDTO> GetResourceRequestWorkflowStatusAsync(Guid resourceRequestId)
        {
            // QueryFirstOrDefault returns the status row, or null when the batch produces none,
            // for example for an id with no request row and no open workflow instance.
            using (this._connectionProvider.CreateTransactionScope(System.Transactions.TransactionScopeOption.Suppress, System.Transactions.TransactionScopeAsyncFlowOption.Enabled))
            using (var connection = this._connectionProvider.GetConnection())
            {
                return await connection.QueryFirstOrDefaultAsync<ResourceRequestWorkflowStatusDTO>(
                   sql: ResourceRequestWorkflowStatus,
                   param: new { resourceRequestId = resourceRequestId })
                   .ConfigureAwait(false);
            }
        }
    }
}
