/*
 * Reads the work locations and work codes that cost lines can be charged against, along with
 * per-task and per-request default values, through Dapper. Get calls three stored procedures in
 * turn (engagement, project, then an unscoped list) and nests their flat result sets into one
 * WorkEntity per engagement, one per project and a last entity with neither id. GetWorkDefaults
 * and GetRequestWorkDefaults each run one inline query and return at most one default row.
 * GetFromEntityAsync runs an access-checked batch for a single engagement or project and groups
 * its flat rows with lookups. Get stores its chosen procedure names in the two string fields just
 * before each call.
 */
using Albezo.CommonServices.Enumerations;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.BusinessServices.Repositories.Project;
using Dapper;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using System.Transactions;
using Albezo.BusinessServices.WebEntities.WorkEntity;

namespace Albezo.BusinessServices.Repositories.WorkEntity
{
    /// <summary>
    /// Work entity repository is handling database calls related to details for cost distribution (entity, time row, initializer) 
    /// </summary>
    public class WorkEntitiesRepository : IWorkEntitiesRepository
    {
        #region Query of Work Entities - Time

        /// <summary>
        /// Procedure for engagement time data, chosen in Get when cpEntity is CPEntity.Time. Get
        /// reads its result sets in this order: ids, groups, locations, categories, codes.
        /// </summary>
        private const string EngagementTimeRetrievalQuery = @"GetEngagementWorkLocationsAndCodesByResource";
        /// <summary>
        /// Project counterpart of the engagement time procedure. It is called with the same
        /// ResourceId parameter and read in the same five-set order.
        /// </summary>
        private const string ProjectTimeRetrievalQuery = @"GetProjectWorkLocationsAndCodesByResource";
        #endregion

        #region Query formated (final)

        /// <summary>
        /// Called with no parameters as a stored procedure. Get reads four result sets from it
        /// (groups, locations, categories, codes) with no id set before them, so its data is not
        /// tied to any engagement or project.
        /// </summary>
        private const string WorkRetrievalQuery = @"GetWorkLocationsAndCodes";

        /// <summary>
        /// Batch text sent as plain SQL by GetFromEntityAsync. The procedure runs only when the
        /// access check function returns 0x01 for the logged-in user and this project; any other
        /// result leaves the batch with no result sets. The procedure's output is read as one
        /// default row, then location lines, then code lines.
        /// </summary>
        private const string ProjectWorkRetrievalQuery = @"
                IF dbo.F_AccessCheckProject(@LoggedInUserId, @EntityId, 0x00) = 0x01
                    EXEC GetProjectWorkLocationsAndCodesByProject @EntityId";

        /// <summary>
        /// Same pattern as the project batch, but it checks engagement access and runs the
        /// contract-based procedure with the engagement id as its argument.
        /// </summary>
        private const string EngagementWorkRetrievalQuery = @"
                IF dbo.F_AccessCheckEngagement(@LoggedInUserId, @EntityId, 0x00) = 0x01
                    EXEC GetWorkLocationsAndCodesByContract @EntityId";

        /// <summary>
        /// Two-part query for one task and resource. The first SELECT takes defaults from the
        /// resource's non-deleted assignment on the task. The second takes task-level defaults and,
        /// through NOT EXISTS, yields rows only when no such assignment exists, so the two parts
        /// never both apply. The LEFT JOINs that filter on Deleted = 0x0 keep the row but turn a
        /// deleted group, location, category or code into a NULL id. A UNION takes its column names
        /// from the first SELECT, so the second part's override columns also arrive as
        /// allowlocoverride and allowworkcodeoverride.
        /// </summary>
        private const string DefaultWorkQuery = @"SELECT  Wlg.WorkLocationGroupId worklocationgroupid,
                                                                                wl.WorkLocationId worklocationid,
                                                                                Wcc.WorkCodeCategoryId workcodecategoryid,
                                                                                wc.WorkCodeId workcodeid,
                                                                                Tawd.AllowTALocOverride allowlocoverride,
                                                                                Tawd.AllowTAWorkCodeOverride allowworkcodeoverride,
                                                                                 @TaskId TaskId,
                                                                                 @ResourceId ResourceId
                                                                        FROM   TaskAssignment Ta WITH (NOLOCK)
                                                                        INNER JOIN TaskAssignmentWorkDefaults Tawd WITH (NOLOCK) ON Ta.TaskAssignmentId = Tawd.TaskAssignmentID
                                                                        LEFT JOIN WorkLocationGroups Wlg WITH (NOLOCK) ON Wlg.WorkLocationGroupId = Tawd.WorkLocationGroupID AND wlg.Deleted = 0x0
                                                                        LEFT JOIN WorkLocations Wl WITH (NOLOCK) ON Wl.WorkLocationId = Tawd.WorkLocationID AND wl.Deleted = 0x0
                                                                        LEFT JOIN WorkCodeCategories Wcc WITH (NOLOCK) ON Wcc.WorkCodeCategoryId = Tawd.WorkCodeCategoryID AND wcc.Deleted = 0x0
                                                                        LEFT JOIN WorkCodes Wc WITH (NOLOCK) ON Wc.WorkCodeId = Tawd.WorkCodeID AND wc.Deleted = 0x0
                                                                        WHERE  Ta.ResourceId = @ResourceId
                                                                        AND ta.Deleted = 0x0
                                                                        AND Ta.TaskId = @TaskId
                                                                        UNION
                                                                        SELECT wlg.WorkLocationGroupId worklocationgroupid,
                                                                               wl.WorkLocationId worklocationid,
                                                                               wcc.WorkCodeCategoryId workcodecategoryid,
                                                                               wc.WorkCodeId workcodeid,
                                                                               t.AllowTALocOverride allowtalocoverride,
                                                                               t.AllowTAWorkCodeOverride allowtaworkcodeoverride,
                                                                               @TaskId TaskId,
                                                                               @ResourceId ResourceId
                                                                        FROM   Tasks t WITH (NOLOCK)
                                                                        INNER JOIN TaskWorkDefaults tw WITH (NOLOCK) ON tw.TaskID = t.TaskId
                                                                        LEFT JOIN WorkLocationGroups wlg WITH (NOLOCK) ON wlg.WorkLocationGroupId = tw.WorkLocationGroupID AND wlg.Deleted = 0x0
                                                                        LEFT JOIN WorkLocations wl WITH (NOLOCK) ON wl.WorkLocationId = tw.WorkLocationID  AND wl.Deleted = 0x0
                                                                        LEFT JOIN WorkCodeCategories wcc WITH (NOLOCK) ON wcc.WorkCodeCategoryId = tw.WorkCodeCategoryID AND wcc.Deleted = 0x0
                                                                        LEFT JOIN WorkCodes wc WITH (NOLOCK) ON wc.WorkCodeId = tw.WorkCodeID AND wc.Deleted = 0x0
                                                                        WHERE  t.Deleted = 0x0
                                                                        AND tw.TaskID = @TaskId
                                                                        AND NOT EXISTS(
                                                                                   SELECT 1
                                                                                   FROM	TaskAssignment ta WITH (NOLOCK)
                                                                                   WHERE	ta.Deleted = 0x0
                                                                                   AND ta.ResourceId = @ResourceId
                                                                                   AND ta.TaskId =  @TaskId)";
        /// <summary>
        /// Request defaults come from the work defaults of the engagement the request belongs to.
        /// The inner join drops the row when the request is missing or its engagement has no
        /// defaults row. Columns use the same aliases as the task query, so both map onto
        /// WorkEntityDefault, and RequestId is echoed back from the parameter.
        /// </summary>
        private const string DefaultRequestWorkQuery = @"SELECT ewd.worklocationgroupid worklocationgroupid, 
                                                                                           ewd.worklocationid worklocationid, 
                                                                                           ewd.workcodecategoryid workcodecategoryid, 
                                                                                           ewd.workcodeid workcodeid, 
                                                                                           ewd.AllowRequestTimeLocOverride allowlocoverride, 
                                                                                           ewd.AllowRequestTimeWorkOverride allowworkcodeoverride,
	                                                                                       @RequestId RequestId
                                                                                    FROM   engagementworkdefaults ewd WITH (NOLOCK) 
                                                                                           INNER JOIN request r WITH (NOLOCK) 
                                                                                             ON r.engagementid = ewd.engagementid 
                                                                                     WHERE  r.requestid = @RequestId ";
        #endregion

        #region Query of Work Entities - Expenses

        /// <summary>
        /// Expense counterpart of the engagement time procedure, chosen in Get when cpEntity is
        /// CPEntity.Expense.
        /// </summary>
        private const string EngagementExpenseRetrievalQuery = @"GetEngagementWorkLocationsAndCodesForExpenseByResource";

        /// <summary>
        /// Project expense procedure, used in Get's second block with the same ResourceId
        /// parameter.
        /// </summary>
        private const string ProjectExpenseRetrievealQuery = @"GetProjectWorkLocationsAndCodesForExpenseByResource";
        #endregion

        /// <summary>
        /// Supplies the transaction scope and connection for GetFromEntityAsync; the other methods
        /// open their connections through ConnectionFactory.
        /// </summary>
        private readonly IConnectionProvider _connectionProvider;

        /// <summary>
        /// Set by Get from cpEntity just before the engagement procedure call, which reads it as
        /// the procedure name.
        /// </summary>
        private string EngagementRetrievalQuery = string.Empty;

        /// <summary>
        /// Set by Get from cpEntity just before the project procedure call, which reads it as the
        /// procedure name.
        /// </summary>
        private string ProjectRetrievalQuery = string.Empty;

        /// <summary>
        /// Flat row shape for the location result set in GetFromEntityAsync. Each row carries one
        /// location together with its group's id and name, so a group's id and name repeat across
        /// rows.
        /// </summary>
        private class WorkLocationLineDTO
        {
            public Guid WorkLocationGroupId { get; set; }
            public string WorkLocationGroupName { get; set; }
            public Guid WorkLocationId { get; set; }
            public string WorkLocationName { get; set; }
        }

        /// <summary>
        /// Flat row shape for the code result set in GetFromEntityAsync. Each row carries one code
        /// together with its category's id and name.
        /// </summary>
        private class WorkCodeLineDTO
        {
            public Guid WorkCodeCategoryId { get; set; }
            public string WorkCodeCategoryName { get; set; }
            public Guid WorkCodeId { get; set; }
            public string WorkCodeName { get; set; }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="WorkEntitiesRepository"/> class.
        /// </summary>
        /// <param name="connectionProvider">The connection provider.</param>
        /// <exception cref="ArgumentNullException">connectionProvider</exception>
        public WorkEntitiesRepository(IConnectionProvider connectionProvider)
        {
            // Null is rejected here, so GetFromEntityAsync can use the provider without a check of
            // its own.
            _connectionProvider = connectionProvider ?? throw new ArgumentNullException("connectionProvider");
        }

        /// <summary>
        /// Gets the cost distribution entities
        /// </summary>
        /// <param name="resourceId">The resource id</param>
        /// <param name="cpEntity">The cPEntity</param>
        /// <returns>Work entities data</returns>
        public IEnumerable<WebEntities.WorkEntity.WorkEntity> Get(Guid resourceId, CPEntity cpEntity)
        {
            var entityWorkLocationDTOList = new List<WorkLocationDTO>();
            var entityWorkCodeDTOList = new List<WorkCodeDTO>();
            // Collects every entity built below, in order: engagement entities first, then project
            // entities, then one unscoped entity last.
            var entityWorkList = new List<WebEntities.WorkEntity.WorkEntity>();

            using (var connection = ConnectionFactory.GetConnection())
            {
                // The same single ResourceId parameter is passed to whichever procedure the switch
                // below selects.
                var paramsEngagement = new { ResourceId = resourceId };

                // Picks the engagement procedure by cost line type. The call below reads the
                // choice from the field, not from a local.
                switch (cpEntity)
                {
                    case CPEntity.Time:
                        {
                            EngagementRetrievalQuery = EngagementTimeRetrievalQuery;
                            break;
                        }
                    case CPEntity.Expense:
                        {
                            EngagementRetrievalQuery = EngagementExpenseRetrievalQuery;
                            break;
                        }
                }

                // Runs as a stored procedure returning several result sets, which must be read in
                // the order the procedure produces them: engagement ids, location groups,
                // locations, code categories, codes. Reading them in any other order would bind
                // rows to the wrong DTO type.
                using (var multiEngagement = connection
                    .QueryMultiple(EngagementRetrievalQuery, paramsEngagement, commandType: CommandType.StoredProcedure))
                {
                    // Each id becomes one WorkEntity. An engagement missing from this set gets no
                    // entity, even if group or code rows mention it.
                    var engagementIds = multiEngagement.Read<Guid>().ToList();
                    var workLocationGroupDTOList = multiEngagement.Read<WorkLocationGroupDTO>().ToList();
                    entityWorkLocationDTOList = multiEngagement.Read<WorkLocationDTO>().ToList();
                    var workCodeCategoryDTOList = multiEngagement.Read<WorkCodeCategoryDTO>().ToList();
                    entityWorkCodeDTOList = multiEngagement.Read<WorkCodeDTO>().ToList();
                    foreach (Guid eId in engagementIds)
                    {
                        var entity = new WebEntities.WorkEntity.WorkEntity() { EngagementId = eId };
                        // Nests the flat rows. For engagement E, each group row tagged with E
                        // becomes a fresh group object, and only location rows tagged with both E
                        // and that group id go inside it. Example: groups G1 and G2 for E, with
                        // locations L1 (E, G1), L2 (E, G2) and L3 (other, G1), yield G1 holding L1
                        // and G2 holding L2.
                        workLocationGroupDTOList.Where(x => x.EngagementId == eId).ToList().ForEach(x =>
                        {
                            // Copies only the id and name, so the engagement tag on the row is not
                            // carried into the nested result.
                            var workLocationGroup = new WorkLocationGroupDTO()
                            {
                                WorkLocationGroupId = x.WorkLocationGroupId,
                                WorkLocationGroupName = x.WorkLocationGroupName
                            };

                            entityWorkLocationDTOList.Where(y => y.EngagementId == eId &&
           y.WorkLocationGroupId == x.WorkLocationGroupId).ToList().ForEach(z =>
             {
                 workLocationGroup.WorkLocations.Add(new WorkLocationDTO()
                 { WorkLocationId = z.WorkLocationId, WorkLocationName = z.WorkLocationName });
             });

                            entity.WorkLocationGroups.Add(workLocationGroup);
                        });

                        // Same nesting for codes: each category tagged with the engagement holds
                        // the codes that match both the engagement id and the category id.
                        workCodeCategoryDTOList.Where(x => x.EngagementId == eId).ToList().ForEach(x =>
                        {
                            var workCodeCategory = new WorkCodeCategoryDTO()
                            {
                                WorkCodeCategoryId = x.WorkCodeCategoryId,
                                WorkCodeCategoryName = x.WorkCodeCategoryName
                            };

                            entityWorkCodeDTOList.Where(y => y.EngagementId == eId &&
                                y.WorkCodeCategoryId == x.WorkCodeCategoryId).ToList().ForEach(z =>
                                {
                                    workCodeCategory.WorkCodes.Add(new WorkCodeDTO()
                                    { WorkCodeId = z.WorkCodeId, WorkCodeName = z.WorkCodeName });
                                });
                            entity.WorkCodeCategories.Add(workCodeCategory);
                        });
                        entityWorkList.Add(entity);
                    }
                }
            }
            using (var connection = ConnectionFactory.GetConnection())
            {
                // Second connection, for the project procedure. It follows the engagement block's
                // five-set order but filters by ProjectId, and the entities it builds carry
                // ProjectId instead of EngagementId.
                var paramsProject = new { ResourceId = resourceId };

                switch (cpEntity)
                {
                    case CPEntity.Time:
                        {
                            ProjectRetrievalQuery = ProjectTimeRetrievalQuery;
                            break;
                        }
                    case CPEntity.Expense:
                        {
                            ProjectRetrievalQuery = ProjectExpenseRetrievealQuery;
                            break;
                        }
                }

                using (var multiProject = connection
                    .QueryMultiple(ProjectRetrievalQuery, paramsProject, commandType: CommandType.StoredProcedure))
                {
                    // Project ids, one WorkEntity each, appended after all engagement entities.
                    var projectIds = multiProject.Read<Guid>().ToList();
                    var workLocationGroupDTOList = multiProject.Read<WorkLocationGroupDTO>().ToList();
                    entityWorkLocationDTOList = multiProject.Read<WorkLocationDTO>().ToList();
                    var workCodeCategoryDTOList = multiProject.Read<WorkCodeCategoryDTO>().ToList();
                    entityWorkCodeDTOList = multiProject.Read<WorkCodeDTO>().ToList();
                    foreach (Guid pId in projectIds)
                    {
                        var entity = new WebEntities.WorkEntity.WorkEntity() { ProjectId = pId };
                        workLocationGroupDTOList.Where(x => x.ProjectId == pId).ToList().ForEach(x =>
                        {
                            var workLocationGroup = new WorkLocationGroupDTO()
                            {
                                WorkLocationGroupId = x.WorkLocationGroupId,
                                WorkLocationGroupName = x.WorkLocationGroupName
                            };

                            // A location is placed in a group only when both its project id and
                            // its group id match. If two projects use the same group id, each gets
                            // its own separately filled group object.
                            entityWorkLocationDTOList.Where(y => y.ProjectId == pId &&
                                y.WorkLocationGroupId == x.WorkLocationGroupId).ToList().ForEach(z =>
                                {
                                    workLocationGroup.WorkLocations.Add(new WorkLocationDTO()
                                    { WorkLocationId = z.WorkLocationId, WorkLocationName = z.WorkLocationName });
                                });

                            entity.WorkLocationGroups.Add(workLocationGroup);
                        });

                        workCodeCategoryDTOList.Where(x => x.ProjectId == pId).ToList().ForEach(x =>
                        {
                            var workCodeCategory = new WorkCodeCategoryDTO()
                            {
                                WorkCodeCategoryId = x.WorkCodeCategoryId,
                                WorkCodeCategoryName = x.WorkCodeCategoryName
                            };

                            entityWorkCodeDTOList.Where(y => y.ProjectId == pId &&
                                y.WorkCodeCategoryId == x.WorkCodeCategoryId).ToList().ForEach(z =>
                                {
                                    workCodeCategory.WorkCodes.Add(new WorkCodeDTO()
                                    { WorkCodeId = z.WorkCodeId, WorkCodeName = z.WorkCodeName });
                                });
                            entity.WorkCodeCategories.Add(workCodeCategory);
                        });
                        entityWorkList.Add(entity);
                    }
                }
            }
            // Third connection, for the unscoped procedure, which takes no parameters and returns
            // no id set.
            using (var connection = ConnectionFactory.GetConnection())
            {
                using (var multi = connection
                    .QueryMultiple(WorkRetrievalQuery, commandType: CommandType.StoredProcedure))
                {
                    var workLocationGroupDTOList = multi.Read<WorkLocationGroupDTO>().ToList();
                    entityWorkLocationDTOList = multi.Read<WorkLocationDTO>().ToList();
                    var workCodeCategoryDTOList = multi.Read<WorkCodeCategoryDTO>().ToList();
                    entityWorkCodeDTOList = multi.Read<WorkCodeDTO>().ToList();

                    // A single entity with neither EngagementId nor ProjectId set. It is added
                    // last even when every result set is empty.
                    var entity = new WebEntities.WorkEntity.WorkEntity();

                    workLocationGroupDTOList.ToList().ForEach(x =>
                    {
                        var workLocationGroup = new WorkLocationGroupDTO()
                        {
                            WorkLocationGroupId = x.WorkLocationGroupId,
                            WorkLocationGroupName = x.WorkLocationGroupName
                        };

                        // With no owner tag to filter on, locations are matched to groups by group
                        // id alone. A location whose group id has no group row is dropped.
                        entityWorkLocationDTOList.Where(y => y.WorkLocationGroupId == x.WorkLocationGroupId)
                                                 .ToList()
                                                 .ForEach(z =>
                                                 {
                                                     workLocationGroup.WorkLocations.Add(new WorkLocationDTO()
                                                     { WorkLocationId = z.WorkLocationId, WorkLocationName = z.WorkLocationName });
                                                 });

                        entity.WorkLocationGroups.Add(workLocationGroup);
                    });

                    // Codes nest under categories by category id alone, mirroring the location
                    // step above.
                    workCodeCategoryDTOList.ToList().ForEach(x =>
                    {
                        var workCodeCategory = new WorkCodeCategoryDTO()
                        {
                            WorkCodeCategoryId = x.WorkCodeCategoryId,
                            WorkCodeCategoryName = x.WorkCodeCategoryName
                        };

                        entityWorkCodeDTOList.Where(y => y.WorkCodeCategoryId == x.WorkCodeCategoryId)
                                             .ToList()
                                             .ForEach(z =>
                                             {
                                                 workCodeCategory.WorkCodes.Add(new WorkCodeDTO()
                                                 { WorkCodeId = z.WorkCodeId, WorkCodeName = z.WorkCodeName });
                                             });
                        entity.WorkCodeCategories.Add(workCodeCategory);
                    });
                    entityWorkList.Add(entity);
                }
            }
            // Example: a resource with two engagements and one project gets four entities back:
            // two with EngagementId, one with ProjectId and one with neither.
            return entityWorkList;
        }

        /// <summary>
        /// Gets the details for cost line from task
        /// </summary>
        /// <param name="taskId">the task id</param>
        /// <param name="resourceId">the resource id</param>
        /// <returns>Default entities values from task</returns>
        public WebEntities.WorkEntity.WorkEntityDefault GetWorkDefaults(Guid taskId, Guid resourceId)
        {
            // Opens its own connection per call and sends the query as plain SQL, not as a
            // procedure.
            using (var connection = ConnectionFactory.GetConnection())
            {
                var paramsDefault = new { TaskId = taskId, ResourceId = resourceId };
                // SingleOrDefault returns null when neither part of the union yields a row. It
                // throws when more than one distinct row comes back, for example when an
                // assignment has two differing defaults rows.
                return connection.Query<WebEntities.WorkEntity.WorkEntityDefault>(DefaultWorkQuery, paramsDefault).SingleOrDefault();
            }
        }
        
        /// <summary>
        /// Gets the details for cost line from request
        /// </summary>
        /// <param name="requestId">the request id</param>
        /// <returns>Default entities values from request</returns>
        public WebEntities.WorkEntity.WorkEntityDefault GetRequestWorkDefaults(Guid requestId)
        {
            using (var connection = ConnectionFactory.GetConnection())
            {
                var paramsDefault = new { RequestId = requestId };
                // Null when the request has no engagement defaults. More than one matching
                // defaults row for the engagement makes SingleOrDefault throw.
                return connection.Query<WebEntities.WorkEntity.WorkEntityDefault>(DefaultRequestWorkQuery, paramsDefault).SingleOrDefault();
            }
        }

        /// <summary>
        /// Gets the work entity from database asynchronously.
        /// </summary>
        /// <param name="executionContext">The execution context.</param>
        /// <param name="cpEntity">The Engagement or Project entity type.</param>
        /// <param name="entityId">The Engagement or Project identifier.</param>
        /// <returns>The work entity from database.</returns>
        /// <exception cref="ArgumentNullException">executionContext</exception>
        /// <exception cref="ArgumentOutOfRangeException">cpEntity</exception>
        public async Task<WebEntities.WorkEntity.WorkEntity> GetFromEntityAsync(IExecutionContext executionContext, 
                                                                                CPEntity cpEntity, 
                                                                                Guid entityId)
        {
            // executionContext.ResourceId is needed below as the user for the access check, so the
            // context is checked before anything else.
            executionContext.ArgumentIsNotNull("executionContext");

            var workEntity = new WebEntities.WorkEntity.WorkEntity();
            string sql = string.Empty;

            // The entity type decides both which id is set on the result and which access-checked
            // batch runs. Any other value, including Time and Expense, throws.
            switch (cpEntity)
            {
                case CPEntity.Engagement:
                    workEntity = new WebEntities.WorkEntity.WorkEntity() { EngagementId = entityId };
                    sql = EngagementWorkRetrievalQuery;
                    break;
                case CPEntity.Project:
                    workEntity = new WebEntities.WorkEntity.WorkEntity() { ProjectId = entityId };
                    sql = ProjectWorkRetrievalQuery;
                    break;
                default:
                    throw new ArgumentOutOfRangeException(nameof(cpEntity), "Invalid entity.");
            }

            // EntityId feeds both the access check and the procedure; LoggedInUserId is the
            // resource from the execution context.
            var param = new { EntityId = entityId, LoggedInUserId = executionContext.ResourceId };

            // Declared outside the using blocks so that grouping can finish after the connection
            // is disposed. Both stay null when no default row was found.
            ILookup<WorkLocationGroupDTO, WorkLocationDTO> workLocations = null;
            ILookup<WorkCodeCategoryDTO, WorkCodeDTO> workCodes = null;

            // The scope is created with Suppress and with async flow enabled, so the reads run
            // outside any ambient transaction and the scope follows the code across the await.
            using(_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Enabled))
            using (var connection = _connectionProvider.GetConnection())
            using (var results = await connection.QueryMultipleAsync(sql, param))
            {
                // The first result set holds the default row, and only its first row is kept. When
                // that row is missing, no further sets are read and the method returns null.
                workEntity.Default = results.Read<WorkEntityDefault>().ToList().FirstOrDefault();

                if (workEntity.Default != null)
                {
                    // Each location line builds a new group object as its key. The comparer passed
                    // in decides which lines share a group, and the lookup keeps the key from the
                    // first line of each group, so that line supplies the group name.
                    workLocations = results.Read<WorkLocationLineDTO>().ToLookup(
                                            x => new WorkLocationGroupDTO() {
                                                WorkLocationGroupId = x.WorkLocationGroupId,
                                                WorkLocationGroupName = x.WorkLocationGroupName
                                            },
                                            x => new WorkLocationDTO() {
                                                WorkLocationId = x.WorkLocationId,
                                                WorkLocationName = x.WorkLocationName
                                            },
                                            new WorkLocationGroupIdEqualityComparer());

                
                     // Codes are grouped the same way, by category, using the category comparer.
                     workCodes = results.Read<WorkCodeLineDTO>().ToLookup(
                                          x => new WorkCodeCategoryDTO() {
                                              WorkCodeCategoryId = x.WorkCodeCategoryId,
                                              WorkCodeCategoryName = x.WorkCodeCategoryName
                                          },
                                          x => new WorkCodeDTO() {
                                              WorkCodeId = x.WorkCodeId,
                                              WorkCodeName = x.WorkCodeName
                                          },
                                          new WorkCodeCategoryIdEqualityComparer());
                }
            }

            // Without a default row the method returns null rather than an entity holding only an
            // id.
            if (workEntity.Default == null)
            {
                return null;
            }

            if (workLocations != null)
            {
                // Groupings come out in the order their keys first appeared. Each key becomes a
                // finished group whose locations are appended in the order their lines arrived.
                foreach (var grouping in workLocations)
                {
                    var workLocationGroup = grouping.Key;

                    workLocationGroup.WorkLocations.AddRange(grouping.ToList());

                    workEntity.WorkLocationGroups.Add(workLocationGroup);
                }
            }

            if (workCodes != null)
            {
                // Same assembly for codes: each category key receives its codes in line order, and
                // categories keep their first-appearance order.
                foreach (var grouping in workCodes)
                {
                    var workCodeCategory = grouping.Key;

                    workCodeCategory.WorkCodes.AddRange(grouping.ToList());

                    workEntity.WorkCodeCategories.Add(workCodeCategory);
                }
            }

            // Example: location lines (G1, L1), (G1, L2), (G2, L3) give two groups, G1 holding L1
            // and L2, then G2 holding L3.
            return workEntity;
        }
    }
}
