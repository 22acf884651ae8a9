/*
 * Reads a resource's project history, skills with competencies, functions and summary from the
 * database through Dapper, and maps the rows onto the DTO classes declared here. GetProjectHistory
 * opens its connection from the static ConnectionFactory. The three async methods instead use the
 * injected connection provider: each opens a suppressed transaction scope with async flow enabled,
 * then one connection per call. The skill and function batches begin with an access check on the
 * logged-in user's resource id and end before any SELECT when it fails. An instance built with the
 * parameterless constructor has no provider, so only GetProjectHistory can be called on it.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using System.Transactions;
using Albezo.BusinessServices.WebEntities.Resource;
using Albezo.CommonServices.Framework;
using Dapper;

namespace Albezo.BusinessServices.Repositories.Resource
{
    /// <summary>
    /// Filled by name from the competency result set of the skill query, whose column lastUsed maps
    /// onto LastUsed. That query doesn't select ResourceId, so the property stays null there.
    /// SkillCategoryId and SkillId are the keys used to attach a competency to its skill.
    /// </summary>
    public class CompetencyDTO
    {
        public Guid CompetencyId { get; set; }
        public string CompetencyName { get; set; }
        public DateTime? LastUsed { get; set; }
        public Guid? ResourceId { get; set; }
        public Guid SkillCategoryId { get; set; }
        public Guid SkillId { get; set; }
        public string YearsExperience { get; set; }
    }

    /// <summary>
    /// One row of the skill result set. Competencies starts as an empty list, so a skill that
    /// matches no competency still has an empty list rather than null.
    /// </summary>
    public class ResourceSkillDTO
    {
        public IList<CompetencyDTO> Competencies { get; set; } = new List<CompetencyDTO>();
        public Guid ResourceId { get; set; }
        public string ResourceName { get; set; }
        public Guid SkillCategoryId { get; set; }
        public string SkillCategoryName { get; set; }
        public Guid SkillId { get; set; }
        public string SkillName { get; set; }
    }

    public class FunctionDTO
    {
        public Guid FunctionId { get; set; }
        public string FunctionName { get; set; }
    }

    /// <summary>
    /// Filled from the single row of the first function result set. Functions is assigned
    /// afterwards from the second set, and only when that row exists.
    /// </summary>
    public class ResourceFunctionsDTO
    {
        public DateTime? EffectiveDate { get; set; }
        public IEnumerable<FunctionDTO> Functions { get; set; }
        public Guid? PrimaryFunctionId { get; set; }
        public string PrimaryFunctionName { get; set; }
        public Guid ResourceId { get; set; }
        public string ResourceName { get; set; }
    }

    /// <summary>
    /// Filled by column name from the first row returned by the GetResourceSummary stored
    /// procedure.
    /// </summary>
    public class ResourceSummaryDTO
    {
        public string FirstName { get; set; }
        public Guid? GlobalWorkgroupId { get; set; }
        public string GlobalWorkgroupName { get; set; }
        public string JobTitle { get; set; }
        public string LastName { get; set; }
        public byte[] Picture { get; set; }
        public Guid? ReportsToId { get; set; }
        public string ReportsToName { get; set; }
        public Guid ResourceId { get; set; }
        public string ResourceName { get; set; }
        public string ResourceTypeId { get; set; }
        public string ResourceTypeName { get; set; }
        public bool ShowPicture { get; set; }
        public bool OutOfOffice { get; set; }
        public string OutOfOfficeMessage { get; set; }
        public Guid? WorkgroupId { get; set; }
        public string WorkgroupName { get; set; }
    }

    public class ResourceRepository: IResourceRepository
    {
        #region Projec History (Timelines)

            /// <summary>
            /// The CTE takes each non-deleted assignment of the resource on a project with status
            /// 'C' or 'A'. For each one it picks the latest of nine date columns, turning future
            /// values into NULL, which MAX ignores. For example, a start two days ago and a planned
            /// finish next month give LastActivity equal to the start. If every date is in the
            /// future, LastActivity is NULL and the outer WHERE drops the row. The grouping keeps
            /// one row per project, function and billing role, with its latest activity, newest
            /// first.
            /// </summary>
            private const string ProjectHistoryQuery = @"
;WITH CTE (CustomerId, ProjectName, ProjectId, ProjectTypeId, FunctionId, LastActivity, Billable, BillingRoleId, ProjectValue, CurrencyId, ProjectStatusId)
	AS (
	SELECT  
		p.CustomerId,
		p.Name,
		p.ProjectId,
		p.CPProjectType,
		ta.FunctionId, 
		(SELECT Max(CASE WHEN v > GetDate() THEN NULL ELSE v END) as MaxDate 
			FROM (VALUES (ta.ActualStart), (ta.ActualFinish), (ta.ForecastStart), (ta.ForecastFinish), (ta.PlannedStart), (ta.PlannedFinish), (ta.StatusDate), (ta.BaselineStart), (ta.BaselineFinish)) AS value(v)),
		p.Billable,
		ta.BillingRole,
		p.ProjectValue,
		p.Currency,
		p.ProjectStatus
	FROM TaskAssignment ta WITH (NOLOCK)
		INNER JOIN Project p WITH (NOLOCK) ON p.ProjectId = ta.ProjectId AND p.Deleted = 0x0 AND ta.Deleted=0x0
		INNER JOIN Tasks ts WITH (NOLOCK) ON ts.TaskId = ta.TaskId AND ts.Deleted = 0x0   
	WHERE (p.ProjectStatus ='C' OR p.ProjectStatus = 'A') AND ta.Resourceid = @ResourceId 
) 
SELECT	c.Name As [CustomerName],
		c.CustomerId,
		ISNull(it.[Description], '') AS [IndustryTypeName],
		c.IndustryType As [IndustryTypeId],
		t.ProjectName,
		t.ProjectId,
		IsNull(cd.[Description], '') As [ProjectTypeName],
		t.ProjectTypeId,
		IsNull(fd.[Name], '') As [FunctionName],
		t.FunctionId, 
		MAX(t.LastActivity) AS [LastActivity],
		t.Billable,
		t.BillingRoleId,
		br.[Description] As [BillingRoleName],
		t.ProjectValue,
		t.CurrencyId,
		curr.[Description] As [CurrencyName],
		t.ProjectStatusId,
		ps.[Description] As [ProjectStatusName]
FROM CTE t
	INNER JOIN Customer c WITH (NOLOCK) on t.CustomerId = c.CustomerId
	LEFT OUTER JOIN IndustryType it WITH (NOLOCK) ON it.Code = c.IndustryType
	LEFT OUTER JOIN CodeDetail cd WITH (NOLOCK) ON cd.CodeType = 'CPPROJECTTYPE' AND cd.CodeDetail = t.ProjectTypeId
	LEFT OUTER JOIN FunctionDescription fd WITH (NOLOCK) ON fd.FunctionId = t.FunctionId
	LEFT OUTER JOIN BillingRole br WITH (NOLOCK) ON br.BillingRoleId = t.BillingRoleId
	LEFT OUTER JOIN CurrencyDescription curr WITH (NOLOCK) ON t.CurrencyId = curr.Code
	LEFT OUTER JOIN ProjectStatus ps WITH (NOLOCK) ON t.ProjectStatusId = ps.Code
WHERE t.LastActivity < GETDATE()
GROUP BY c.Name,
		c.CustomerId,
		ISNull(it.[Description], ''),
		c.IndustryType,
		t.ProjectName,
		t.ProjectId,
		IsNull(cd.[Description], ''),
		t.ProjectTypeId,
		IsNull(fd.[Name], ''),
		t.FunctionId,
		t.Billable,
		t.BillingRoleId,
		br.[Description],
		t.ProjectValue,
		t.CurrencyId,
		curr.[Description],
		t.ProjectStatusId,
		ps.[Description]
ORDER BY LastActivity Desc";

            /// <summary>
            /// Synchronous, and it doesn't use the injected provider. It returns an empty list when
            /// the resource has no qualifying assignments.
            /// </summary>
            public IEnumerable<ResourceProjectHistoryDTO> GetProjectHistory(Guid resourceId)
            {
                var result = new List<ResourceProjectHistoryDTO>();

                using (var connection = ConnectionFactory.GetConnection())
                {
                    var parameters = new { ResourceId = resourceId };
                    // Buffered, so the rows are fully read before the connection is disposed. A
                    // command timeout of 0 means the command waits without limit.
                    result = connection.Query<ResourceProjectHistoryDTO>(ProjectHistoryQuery, parameters, null, true, 0, CommandType.Text).ToList();
                }
                return result;
            }
        #endregion

        /// <summary>
        /// Stays null when the parameterless constructor is used; all three async methods
        /// dereference it.
        /// </summary>
        private readonly CommonServices.Framework.IConnectionProvider _connectionProvider;

        public ResourceRepository()
        { }

        /// <summary>
        /// Rejects a null provider up front, so the async methods never meet a null provider on an
        /// instance built this way.
        /// </summary>
        public ResourceRepository(CommonServices.Framework.IConnectionProvider connectionProvider)
        {
            _connectionProvider = connectionProvider ?? throw new ArgumentNullException(nameof(connectionProvider));
        }

        #region Skills

        /// <summary>
        /// A NULL access-check result counts as 0x00, and then the batch returns with no result
        /// sets. The first set lists the resource's skills whose resource, category and skill are
        /// not deleted, ordered by category name and then skill name. The second set lists all of
        /// the resource's competencies, keyed by category code, skill code and competency code.
        /// </summary>
        private const string ResourceSkillQuery = @"
IF(ISNULL((SELECT dbo.F_AccessCheckResource(@LoggedInUserId, @ResourceId, 0x00)), 0x00) = 0x00)
    BEGIN
	    RETURN
    END 
--Skill
SELECT
    rs.ResourceId,
    r.FullName AS ResourceName,
    rs.SkillCategoryCode AS SkillCategoryId,
    sc.[Name] AS SkillCategoryName,
    rs.SkillCode AS SkillId,
    sk.[Name] AS SkillName
FROM ResourceSkill rs WITH(NOLOCK)
    INNER JOIN Resources r WITH(NOLOCK) ON rs.ResourceId = r.ResourceId
    INNER JOIN SkillCategory sc WITH(NOLOCK) ON rs.SkillCategoryCode = sc.Code
    INNER JOIN Skill sk WITH(NOLOCK) ON rs.SkillCode = sk.SkillCode
WHERE sc.Deleted = 0x0 
    AND sk.Deleted = 0x0
    AND r.Deleted = 0x0
    AND rs.ResourceId = @ResourceId 
ORDER BY sc.[Name], sk.[Name]

----competency
SELECT
    sc.SkillCategoryCode AS SkillCategoryId,
    sc.SkillCode AS SkillId,
    sc.[Name] AS CompetencyName,
    rc.CompetencyCode AS CompetencyId,
    rc.YearsExperience,
    rc.lastUsed
FROM ResourceCompetency rc WITH(NOLOCK)
    INNER JOIN SkillCompetency sc WITH(NOLOCK) ON rc.CompetencyCode=sc.Code AND rc.SkillCode=sc.SkillCode AND rc.SkillCategoryCode=sc.SkillCategoryCode
WHERE sc.Deleted = 0x0 
    AND rc.ResourceId = @ResourceId
ORDER BY sc.SkillCategoryCode, sc.SkillCode, sc.[Name]";

        /// <summary>
        /// Returns a collection of skills and their competencies levels for a given resource Id.
        /// </summary>
        /// <param name="executionContext">context of the logged in user</param>
        /// <param name="resourceId">resourceId</param>
        /// <returns>The skills and competency levels the resource has.</returns>
        public async Task<IEnumerable<ResourceSkillDTO>> GetResourceSkillAsync(IExecutionContext executionContext, Guid resourceId)
        {
            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }

            List<ResourceSkillDTO> skillResult = null;
            // Suppress keeps these reads out of any ambient transaction. Enabled lets the scope
            // flow across the await.
            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Enabled))
            {
                using (var connection = _connectionProvider.GetConnection())
                {
                    // LoggedInUserId feeds the access check, and ResourceId is the resource being
                    // read.
                    var parameters = new {ResourceId = resourceId, LoggedInUserId = executionContext.ResourceId};
                    using (var multi = await connection.QueryMultipleAsync(ResourceSkillQuery, parameters, null, null, CommandType.Text).ConfigureAwait(false))
                    {
                        // Result grids must be read in order, so the skills have to be read before
                        // the competencies.
                        var skills = multi.Read<ResourceSkillDTO>().ToList();
                        // The competency set is read only when at least one skill came back;
                        // otherwise skillResult stays null.
                        if (skills.Any())
                        {
                            skillResult = skills;
                            var competencies = multi.Read<CompetencyDTO>().ToList();
                            if (competencies.Any())
                            {
                                // Each skill gets the competencies whose category and skill ids
                                // both match its own. A skill with category A and skill X takes
                                // only the competencies with A and X. The Select changes the skill
                                // objects in place.
                                skillResult = skills.Select(x => { x.Competencies = competencies.Where(y => y.SkillCategoryId == x.SkillCategoryId && y.SkillId == x.SkillId).ToList(); return x; }).ToList();
                            }
                        }
                    }
                }
            }

            // A null result, when no skills were found, becomes an empty sequence for the caller.
            return skillResult?.ToList() ?? Enumerable.Empty<ResourceSkillDTO>();
        }
        #endregion

        #region Function
        /// <summary>
        /// As in the skill query, a NULL access-check result is treated as 0x0, so the batch
        /// returns. The first set joins manager changes with the current primary function, and
        /// TOP 1 with a descending effective date keeps the latest one; when there is none, the
        /// hire date is used.
        /// </summary>
        private const string ResourceFunctionsQuery = @"
IF (ISNULL((SELECT dbo.F_ACCESSCHECKRESOURCE(@loggedInUserId,@ResourceId,0x0)), 0x0) = 0x0)
  BEGIN
    RETURN;
  END
SELECT   TOP 1 r.resourceid,
               r.[FullName] AS [ResourceName],
               r.alternatename AS alternatename,
               r.primaryfunctionid,
               ISNULL(pf.[Name],'') AS primaryfunctionname,
               ISNULL(mc.effectivedate,r.hiredate) AS effectivedate
FROM     resources r WITH (NOLOCK)
         LEFT OUTER JOIN functiondescription pf WITH (NOLOCK)
           ON pf.functionid = r.primaryfunctionid
              AND pf.deleted = 0x0
         LEFT OUTER JOIN managerchanges mc WITH (NOLOCK)
           ON mc.resourceid = r.resourceid
              AND mc.primaryfunctionid = r.primaryfunctionid
              AND mc.updated = 0x1
WHERE    r.resourceid = @ResourceId
         AND r.deleted = 0x0
ORDER BY mc.effectivedate DESC;
SELECT   f.functionid,
         ISNULL(f.[Name],'') AS functionname
FROM     resources r WITH (NOLOCK)
         INNER JOIN resourcefunction rf WITH (NOLOCK)
           ON rf.resourceid = r.resourceid
         INNER JOIN functiondescription f WITH (NOLOCK)
           ON f.functionid = rf.functionid
              AND f.deleted = 0x0
WHERE    r.resourceid = @ResourceId
         AND r.deleted = 0x0
ORDER BY f.[Name]
";
        /// <summary>
        /// Returns the resource primary function and all functions
        /// </summary>
        /// <param name="executionContext">context of the logged in user</param>
        /// <param name="resourceId">resourceId</param>
        /// <returns>Resources function</returns>
        public async Task<ResourceFunctionsDTO> GetFunctionsAsync(IExecutionContext executionContext, Guid resourceId)
        {
            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }
            // Stays null when the first set has no row, for example when the resource is deleted
            // or missing.
            ResourceFunctionsDTO resourceFunction;
            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Enabled))
            {
                using (var connection = _connectionProvider.GetConnection())
                {
                    // The batch declares @loggedInUserId in lowercase; SQL Server parameter names
                    // are matched without regard to case under the usual collations, so this binds
                    // to LoggedInUserId.
                    var parameters = new {ResourceId = resourceId, LoggedInUserId = executionContext.ResourceId};
                    using (var multi = await connection.QueryMultipleAsync(ResourceFunctionsQuery, parameters, null, null, CommandType.Text).ConfigureAwait(false))
                    {
                        // TOP 1 in the query gives at most one row, so FirstOrDefault yields null
                        // when the row is absent.
                        resourceFunction = (await multi.ReadAsync<ResourceFunctionsDTO>().ConfigureAwait(false))?.ToList()?.FirstOrDefault();

                        // When the first set had no row, the second set is left unread and the
                        // method returns null.
                        if (resourceFunction != null)
                        {
                            // The functions come back ordered by name. The null check falls back
                            // to an empty sequence.
                            resourceFunction.Functions = (await multi.ReadAsync<FunctionDTO>().ConfigureAwait(false))?.ToList() ?? Enumerable.Empty<FunctionDTO>();
                        }
                    }
                }
            }
            return resourceFunction;
        }
        #endregion

        #region Summary
        /// <summary>
        /// This is a stored procedure name, not SQL text, which is why the call below passes
        /// CommandType.StoredProcedure.
        /// </summary>
        private const string ResourceSummaryQuery = "GetResourceSummary";

        /// <summary>
        /// Returns resource information
        /// </summary>
        /// <param name="executionContext">context of the logged in user</param>
        /// <param name="resourceId">resourceId</param>
        /// <returns>Resources information</returns>
        public async Task<ResourceSummaryDTO> GetSummaryAsync(IExecutionContext executionContext, Guid resourceId)
        {
            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }
            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Enabled))
            {
                using (var connection = _connectionProvider.GetConnection())
                {
                    // Passed as LoggedInUserId alongside the target ResourceId. The procedure
                    // receives both ids.
                    var loggedInUserId = executionContext.ResourceId;
                    var parameters = new { ResourceId = resourceId, LoggedInUserId = loggedInUserId };
                    // Returns the first row, or null when the procedure yields none. The
                    // connection and scope are disposed only after the awaited query completes.
                    return await connection.QueryFirstOrDefaultAsync<ResourceSummaryDTO>(ResourceSummaryQuery, parameters, null, null, CommandType.StoredProcedure);
                }
            }
        }
        #endregion
    }
}
