/*
 * Reads requests and data tied to them for the current user through Dapper. It takes the SQL text
 * from an IRequestQueryProvider and the valid request types and priorities from an
 * INameValueListsRepository. Each query method obtains a transaction scope from the connection
 * provider, then a connection inside it. GetRequestsAsync first checks the Type and Priority
 * filter values against the available lists and returns nothing when none match, pruning unknown
 * values otherwise. It then reads requests and their resource demands as two result sets and
 * attaches each demand to its request.
 */
namespace Albezo.BusinessServices.Repositories.Request
{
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

    public class RequestRepository : IRequestRepository
    {
        private readonly IConnectionProvider _connectionProvider;
        private readonly INameValueListsRepository _nameValueListsRepository;
        private readonly IRequestQueryProvider _requestQueryProvider;

        /// <summary>
        /// All three dependencies are required, and a null one throws ArgumentNullException at
        /// construction.
        /// </summary>
        public RequestRepository(
            IConnectionProvider connectionProvider,
            IRequestQueryProvider requestQueryProvider,
            INameValueListsRepository nameValueListsRepository)
        {
            _connectionProvider = connectionProvider ?? throw new ArgumentNullException("connectionProvider");
            _requestQueryProvider = requestQueryProvider ?? throw new ArgumentNullException("requestQueryProvider");
            _nameValueListsRepository = nameValueListsRepository ?? throw new ArgumentNullException("nameValueListsRepository");
        }

        /// <summary>
        /// Builds the SQL from the filter via GetRetrievalRequestQuery and binds the filter's
        /// entity, status and type lists plus the caller's ResourceId. The rows are materialized
        /// with ToList before the connection and scope are disposed.
        /// </summary>
        public async Task<IEnumerable<RequestDTO>> GetAsync(IExecutionContext executionContext, RequestFilter filter)
        {
            executionContext.ArgumentIsNotNull(nameof(executionContext));
            filter.ArgumentIsNotNull(nameof(filter));

            var parameters = new
            {
                filter.EntityId,
                ResourceId = executionContext.ResourceId,
                filter.Statuses,
                filter.ExcludedStatuses,
                filter.Types,
                filter.ExcludedTypes
            };

            // The scope is created before the connection so the connection is obtained inside it,
            // and disposal runs in reverse order, connection first.
            using (_connectionProvider.CreateTransactionScope())
            {
                using (var connection = _connectionProvider.GetConnection())
                {
                    return (await connection.QueryAsync<RequestDTO>(_requestQueryProvider.GetRetrievalRequestQuery(filter), parameters)).ToList();
                }
            }
        }

        public async Task<IEnumerable<RelatedContractDTO>> GetRelatedContractsAsync(IExecutionContext executionContext, Guid requestId)
        {
            if (executionContext == null)
                throw new ArgumentNullException(nameof(executionContext));

            using (_connectionProvider.CreateTransactionScope())
            {
                using (var connection = _connectionProvider.GetConnection())
                {
                    var parameters = new
                    {
                        requestId,
                        resourceId = executionContext.ResourceId
                    };

                    return (await connection.QueryAsync<RelatedContractDTO>(_requestQueryProvider.GetRelatedContractsQuery(), parameters).ConfigureAwait(false)).ToList();
                }
            }
        }

        public async Task<IEnumerable<RelatedTaskDTO>> GetRelatedTasksAsync(IExecutionContext executionContext, Guid requestId)
        {
            if (executionContext == null)
                throw new ArgumentNullException(nameof(executionContext));

            using (_connectionProvider.CreateTransactionScope())
            {
                using (var connection = _connectionProvider.GetConnection())
                {
                    // Each feature flag is a boolean that is true only when the context's Features
                    // contains that name.
                    var parameters = new
                    {
                        requestId,
                        resourceId = executionContext.ResourceId,
                        isVPJEnabled = executionContext.Features.Contains("VPJ"),
                        isEPJEnabled = executionContext.Features.Contains("EPJ"),
                        isMTKEnabled = executionContext.Features.Contains("MTK")
                    };

                    return (await connection.QueryAsync<RelatedTaskDTO>(_requestQueryProvider.GetRelatedTasksQuery(), parameters).ConfigureAwait(false)).ToList();
                }
            }
        }

        /// <summary>
        /// A null filter is replaced by a new RequestFilter, so the queue and column filters take
        /// that type's defaults.
        /// </summary>
        public async Task<IEnumerable<RequestDTO>> GetRequestsAsync(IExecutionContext executionContext, IRequestFilter requestFilter = null)
        {
            var filter = requestFilter ?? new RequestFilter();

            // Priority and Type are bound as IN-clause values, while RequestNumber, Assignee,
            // Customer and Status are bound as LIKE-clause values through the filter extensions.
            var parameters = new
            {
                executionContext.ResourceId,
                LoggedInUserId = executionContext.ResourceId,
                priorityIds = filter.Filters.GetInClauseParameterValue<Guid>("Priority"),
                requestQueueId = filter.RequestQueueId,
                types = filter.Filters.GetInClauseParameterValue<string>("Type"),
                requestNumber = filter.Filters.GetLikeClauseParameterValue("RequestNumber"),
                assignee = filter.Filters.GetLikeClauseParameterValue("Assignee"),
                customer = filter.Filters.GetLikeClauseParameterValue("Customer"),
                status = filter.Filters.GetLikeClauseParameterValue("Status")
            };

            var requestTypes = filter.Filters.Get<string[]>("Type");

            var availableRequestTypes = (await _nameValueListsRepository.GetRequestTypesAsync().ConfigureAwait(false)).Select(s => s.Id).ToList();

            // If the caller asked for types and none of them is among the available types, no
            // query runs and an empty sequence is returned. For example, Type ["X"] against
            // available ["A","B"] returns nothing.
            if (requestTypes != null && requestTypes.Any() && !requestTypes.Intersect(availableRequestTypes).Any())
            {
                return Enumerable.Empty<RequestDTO>();
            }

            // Otherwise the Type filter keeps only known values. For example, ["A","X","A"]
            // against ["A","B"] becomes ["A"], since Intersect also drops duplicates.
            RemoveInvalidValuesFromFilter(filter, "Type", requestTypes, availableRequestTypes);

            var requestPriorities = filter.Filters.Get<Guid[]>("Priority");

            var availableRequestPriorities = (await _nameValueListsRepository.GetRequestPrioritiesAsync().ConfigureAwait(false)).Select(s => s.Id).ToList();

            // Priorities follow the same rule as types and are compared as Guids.
            if (requestPriorities != null && requestPriorities.Any() && !requestPriorities.Intersect(availableRequestPriorities).Any())
            {
                return Enumerable.Empty<RequestDTO>();
            }

            RemoveInvalidValuesFromFilter(filter, "Priority", requestPriorities, availableRequestPriorities);

            using (_connectionProvider.CreateTransactionScope())
            {
                using (var connection = _connectionProvider.GetConnection())
                {
                    // The query text is built from the filter after pruning. Its result sets must
                    // come back as requests first, then resource demands.
                    using (var resultSet = await connection.QueryMultipleAsync(_requestQueryProvider.GetRetrievalRequestsQuery(filter), parameters).ConfigureAwait(false))
                    {
                        var requests = resultSet.Read<RequestDTO>().ToList();

                        var resourceDemands = resultSet.Read<ResourceDemandDTO>().ToList();
                        if (resourceDemands.Any())
                        {
                            // Each request gets the demands whose RequestId equals its own, and
                            // when there are no demand rows this step is skipped.
                            requests = requests.Select(r =>
                            {
                                r.ResourceDemands = resourceDemands.Where(rd => rd.RequestId.Equals(r.RequestId)).ToList();
                                return r;
                            }).ToList();
                        }

                        return requests ?? Enumerable.Empty<RequestDTO>();
                    }
                }
            }
        }

        /// <summary>
        /// Returns the status of one request, or null when the query yields no row, since
        /// QueryFirstOrDefaultAsync gives the default for a reference type.
        /// </summary>
        public async Task<RequestWorkflowStatusDTO> GetRequestWorkflowStatusAsync(Guid requestId)
        {
            using (_connectionProvider.CreateTransactionScope())
            {
                using (var connection = _connectionProvider.GetConnection())
                {
                    var parameters = new
                    {
                        RequestId = requestId
                    };

                    return await connection.QueryFirstOrDefaultAsync<RequestWorkflowStatusDTO>(_requestQueryProvider.GetRequestWorkflowStatus(), parameters).ConfigureAwait(false);
                }
            }
        }

        /// <summary>
        /// Does nothing when filterValues is null or empty. Otherwise it replaces the filterName
        /// entry with the values also found in validValues, or with an empty array when validValues
        /// is empty.
        /// </summary>
        private static void RemoveInvalidValuesFromFilter<T>(IEntityFilter filter, string filterName, IList<T> filterValues, IList<T> validValues)
        {
            if (filterValues != null && filterValues.Any())
            {
                filter.Filters[filterName] = !validValues.Any() ? new T[] { } : filterValues.Intersect(validValues).ToArray();
            }
        }
    }
}
