/*
 * Reads project data with Dapper, and each public method opens its connection inside a scope that
 * suppresses any ambient transaction and lets the scope flow across awaits. The SQL comes either
 * from the query provider or from named stored procedures. GetProjectsAsync does the most work. It
 * checks requested status codes against the list from the name-value repository and narrows the
 * filter. It then reads a multi-result query in which the project rows are followed by sets of
 * editors, viewers and portfolio memberships. Those sets are attached to their projects by project
 * id.
 */
using Albezo.BusinessServices.Project;
using Albezo.BusinessServices.Repositories.EntityFilter;
using Albezo.BusinessServices.Repositories.NameValueLists;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Dapper;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using System.Transactions;

namespace Albezo.BusinessServices.Repositories.Project
{
    public class ProjectRepository : IProjectRepository
    {
        private readonly IConnectionProvider _connectionProvider;
        private readonly INameValueListsRepository _nameValueListsRepository;
        private readonly IProjectQueryProvider _projectQueryProvider;

        public ProjectRepository(
            IConnectionProvider connectionProvider,
            IProjectQueryProvider projectQueryProvider,
            INameValueListsRepository nameValueListsRepository)
        {
            // Each dependency is checked at construction, so a missing one fails here rather than
            // at the first query.
            _connectionProvider = connectionProvider ?? throw new ArgumentNullException(nameof(connectionProvider));
            _projectQueryProvider = projectQueryProvider ?? throw new ArgumentNullException(nameof(projectQueryProvider));
            _nameValueListsRepository = nameValueListsRepository ?? throw new ArgumentNullException(nameof(nameValueListsRepository));
        }

        public async Task<ProjectDataForConversionToFTEDTO> GetDataForConversionToFTEAsync(Guid projectId)
        {
            // The anonymous object's property name, projectId, becomes the name of the query
            // parameter.
            var guid = new { projectId };

            // Suppress keeps this read out of any transaction the caller has open, and async flow
            // must be enabled for the scope to stay valid across the await below.
            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Enabled))
            {
                using (var connection = _connectionProvider.GetConnection())
                {
                    // Yields null when the query returns no row.
                    return await connection.QueryFirstOrDefaultAsync<ProjectDataForConversionToFTEDTO>(
                        _projectQueryProvider.GetRetrievalQueryDataForConversionToFTE(),
                        guid).ConfigureAwait(false);
                }
            }
        }

        public async Task<ProjectFinanceCardDTO> GetFinanceCardAsync(IExecutionContext executionContext, Guid projectId)
        {
            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }

            ProjectFinanceCardDTO result;

            var parameters = new
            {
                ProjectId = projectId,
                ViewerResourceId = executionContext.ResourceId
            };

            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Enabled))
            {
                using (var connection = _connectionProvider.GetConnection())
                {
                    // The procedure returns two result sets, the card row and then the expense
                    // resources, and they must be read in that order.
                    using (var multi = await connection.QueryMultipleAsync("GetProjectFinanceCard", parameters, commandType: CommandType.StoredProcedure).ConfigureAwait(false))
                    {
                        // Only the first row of the first set is kept, and result stays null if
                        // that set is empty.
                        result = multi.Read<ProjectFinanceCardDTO>().ToList().FirstOrDefault();
                        // With no card row the second set is never read and the method returns
                        // null, not a card with an empty resource list.
                        if (result != null)
                        {
                            result.ExpenseResources = multi.Read<ProjectExpenseResourceDTO>().ToList();
                        }
                    }
                }
            }

            return result;
        }

        public async Task<IEnumerable<ProjectDTO>> GetProjectsAsync(IExecutionContext executionContext, IProjectFilter entityFilter = null)
        {
            // A null filter is replaced by a new ProjectFilter so that the Filters reads below
            // have an object to work on.
            var filter = entityFilter ?? new ProjectFilter();

            // Filter out invalid Project Statuses where they are passed in if and only if passed originally
            string[] projectStatuses = filter.Filters.Get<string[]>("Status");                
            
            var validProjectStatuses = await _nameValueListsRepository
                                            .GetProjectStatusAsync(executionContext)
                                            .ConfigureAwait(false);

            // The Id of each status from the name-value list, compared below with the codes the
            // caller passed.
            var validProjects = validProjectStatuses.Select(s => s.Id).ToList();
            // For example, with requested {"X","Y"} and valid {"A","C"} the intersection is empty,
            // so an empty result is returned without querying. With no statuses requested (null or
            // empty), the method goes on.
            if (projectStatuses != null && projectStatuses.Any() && !projectStatuses.Intersect(validProjects).Any())
            {
                // No Projects are returned since project statuses passed are invalid
                return Enumerable.Empty<ProjectDTO>();
            }

            // For example, requested {"A","X"} with "A" valid leaves {"A"} in the filter, so
            // invalid codes never reach the query parameter.
            RemoveInvalidProjectStatusFromFilter(filter, projectStatuses, validProjects);

            // ViewerResourceId and LoggedInUserId both take the caller's ResourceId. The other
            // values come from the filter's Status and like-clause entries.
            var parameters = new
            {
                ViewerResourceId = executionContext.ResourceId,
                LoggedInUserId = executionContext.ResourceId,
                ProjectStatus = filter.Filters.GetInClauseParameterValue<string>("Status"),
                Engagement = filter.Filters.GetLikeClauseParameterValue("Engagement"),
                Customer = filter.Filters.GetLikeClauseParameterValue("Customer"),
                ProjectName = filter.Filters.GetLikeClauseParameterValue("Project"),
                ProjectContactName = filter.Filters.GetLikeClauseParameterValue("ProjectContact")
            };

            List<ProjectDTO> projects;

            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Enabled))
            {
                using (var connection = _connectionProvider.GetConnection())
                {
                    // The query text depends on the filter. The readers below must consume its
                    // result sets in order: projects, editors, viewers and portfolio members.
                    using (var multi = await connection.QueryMultipleAsync(
                                _projectQueryProvider.GetRetrievalProjectsQuery(filter),
                                parameters).ConfigureAwait(false))
                    {
                        projects = multi.Read<ProjectDTO>().ToList();

                        // Each row is split at the "Id" column: the earlier column maps to the
                        // project Guid, and the columns from Id onward map to the IdentityField.
                        // The pairs are then grouped into one list per project id.
                        var editors = multi.Read<Guid, IdentityField<Guid>, KeyValuePair<Guid, IdentityField<Guid>>>((projectId, resource) => new KeyValuePair<Guid, IdentityField<Guid>>(projectId,resource),"Id").ToLookup(a => a.Key, x => x.Value).ToDictionary(a => a.Key, a => a.ToList());
                        // When no editor rows come back, the projects keep whatever Editors value
                        // they were read with.
                        if (editors.Any())
                        {
                            projects = projects.Select(p =>
                            {
                                // Keys are unique, so SingleOrDefault cannot throw, and a project
                                // with no editors gets null rather than an empty list. Each
                                // project scans the whole dictionary instead of doing a key
                                // lookup.
                                p.Editors = editors.Where(a => a.Key == p.ProjectId).Select(a => a.Value).SingleOrDefault();
                                return p;
                            }).ToList();
                        }

                        //Fetch Project Viewers
                        var viewers = multi.Read< Guid, IdentityField<Guid>, KeyValuePair<Guid, IdentityField<Guid>>>((projectId, resource) => new KeyValuePair<Guid, IdentityField<Guid>>(projectId, resource), "Id").ToLookup(a => a.Key, x => x.Value).ToDictionary(a => a.Key, a => a.ToList());
                        // Works the same way as the editors step: a project with no viewer rows
                        // gets null Viewers, provided any viewer rows were returned at all.
                        if (viewers.Any())
                        {
                            projects = projects.Select(p =>
                            {
                                p.Viewers = viewers.Where(a => a.Key == p.ProjectId).Select(a => a.Value).SingleOrDefault();
                                return p;
                            }).ToList();
                        }

                        //Fetch Portfolios
                        var portfolioMembers = multi.Read<Guid, IdentityField<Guid>, KeyValuePair<Guid, IdentityField<Guid>>>((projectId, portfolioMember) => new KeyValuePair<Guid, IdentityField<Guid>>(projectId, portfolioMember), "Id").ToLookup(a => a.Key, x => x.Value).ToDictionary(a => a.Key, a => a.ToList());
                        // The last result set. It follows the same grouping and assignment rules,
                        // with null for projects that have no memberships.
                        if (portfolioMembers.Any())
                        {
                            projects = projects.Select(p =>
                            {
                                p.PortfolioMembership = portfolioMembers.Where(a => a.Key == p.ProjectId).Select(a => a.Value).SingleOrDefault();
                                return p;
                            }).ToList();
                        }
                    }
                }
            }

            // Returns a new list copied from projects.
            return projects.ToList();
        }

        public async Task<IEnumerable<RelatedProjectDTO>> GetRelatedProjectsAsync(RelatedProjectEntityType entityType, Guid entityId, string projectStatusCode, IExecutionContext executionContext)
        {
            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }

            if (entityType != RelatedProjectEntityType.Customer && !projectStatusCode.ToUpperInvariant().In("A", "C", "I", "R"))
            {
                throw new ArgumentOutOfRangeException(nameof(projectStatusCode), "Invalid Status Code");
            }

            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Enabled))
            {
                using (var connection = _connectionProvider.GetConnection())
                {
                    var parameters = new
                    {
                        ViewerResourceId = executionContext.ResourceId,
                        EntityId = entityId,
                        ProjectStatusCode = projectStatusCode
                    };

                    // The query text depends on the entity type. The rows are copied into a list
                    // before the connection is disposed.
                    return (await connection
                          .QueryAsync<RelatedProjectDTO>(_projectQueryProvider.GetRetrievalQueryAssociatedProjects(entityType), parameters).ConfigureAwait(false))
                          .ToList();
                }
            }
        }

        public async Task<ProjectSummaryCardDTO> GetSummaryCardAsync(IExecutionContext executionContext, Guid projectId)
        {
            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }

            var parameters = new
            {
                ProjectId = projectId,
                ViewerResourceId = executionContext.ResourceId
            };

            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Enabled))
            {
                using (var connection = _connectionProvider.GetConnection())
                {
                    // The GetProjectSummary procedure's first row is mapped to the card, and the
                    // result is null if there is none.
                    return await connection.QueryFirstOrDefaultAsync<ProjectSummaryCardDTO>(
                        "GetProjectSummary",
                        parameters,
                        commandType: CommandType.StoredProcedure).ConfigureAwait(false);
                }
            }
        }

        /// <summary>
        /// Removes the invalid project status from filter as described below:
        /// If project status were passed in the filter and none of them are valid project status => Assigns an empty array to project statuses in filter
        /// If project status were passed in the filter and atleast one of them is a valid project status => Retains the valid project statuses in the filter
        /// </summary>
        /// <param name="filter"></param>
        /// <param name="projectStatuses"></param>
        /// <param name="validProjectStatuses"></param>
        private static void RemoveInvalidProjectStatusFromFilter(IEntityFilter filter, IList<string> projectStatuses, IList<string> validProjectStatuses)
        {
            // When the caller passed no statuses, the filter's Status entry is left as it was.
            if (projectStatuses != null && projectStatuses.Any())
            {
                filter.Filters["Status"] = validProjectStatuses.Any()
                                            ? projectStatuses.Intersect(validProjectStatuses).ToArray() : new string[] { };
            }
        }
    }
}
