/*
 * Reads contract data for a caller through Dapper: billing details, filtered contract lists,
 * projected resources with their qualifications, request SLAs, revenue recognition, split billing
 * and a summary. Every public method rejects a null execution context, opens a transaction scope
 * with Suppress, takes a connection from the provider and passes the caller's ResourceId as a
 * parameter. SQL text comes from the injected query provider, except for two stored procedures
 * called by name. Multi-result reads consume result sets strictly in order and skip the later sets
 * when the first set has no row. Contract list filtering first prunes the requested statuses
 * against the name-value list repository.
 */
using Albezo.BusinessServices.Repositories.EntityFilter;
using Albezo.BusinessServices.Repositories.NameValueLists;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Dapper;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using System.Transactions;

namespace Albezo.BusinessServices.Repositories.Contract
{
    public class ContractRepository : IContractRepository
    {
        /// <summary>
        /// Supplies connections and transaction scopes for every query in this class.
        /// </summary>
        private readonly IConnectionProvider _connectionProvider;
        private readonly IContractQueryProvider _contractQueryProvider;
        private readonly INameValueListsRepository _nameValueListsRepository;

        /// <summary>
        /// Throws ArgumentNullException if any dependency is null, so later methods can use the
        /// fields without checks.
        /// </summary>
        public ContractRepository(IConnectionProvider connectionProvider, IContractQueryProvider contractQueryProvider, INameValueListsRepository nameValueListsRepository)
        {
            _connectionProvider = connectionProvider ?? throw new ArgumentNullException(nameof(connectionProvider));
            _contractQueryProvider = contractQueryProvider ?? throw new ArgumentNullException(nameof(contractQueryProvider));
            _nameValueListsRepository = nameValueListsRepository ?? throw new ArgumentNullException(nameof(nameValueListsRepository));
        }

        /// <summary>
        /// Calls the GetContractBillingInformation procedure, whose first result set is the billing
        /// header and whose second is the address; returns null when there is no header row.
        /// </summary>
        public async Task<ContractBillingInfoDTO> GetBillingInfoAsync(IExecutionContext executionContext, Guid contractId)
        {
            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }

            ContractBillingInfoDTO contractBillingInfo;

            // Suppress keeps these reads out of any caller's ambient transaction, and async flow
            // lets the scope survive the await inside it.
            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Enabled))
            using (IDbConnection connection = _connectionProvider.GetConnection())
            using (var gr = await connection.QueryMultipleAsync("GetContractBillingInformation", new { ContractId = contractId, ResourceId = executionContext.ResourceId }, commandType: CommandType.StoredProcedure))
            {
                // Only the first header row is kept; any further rows are discarded.
                contractBillingInfo = gr.Read<ContractBillingInfoDTO>().ToList().FirstOrDefault();
                if (contractBillingInfo != null)
                {
                    // The grid reader is sequential, so the address set can only be read after the
                    // header set, and it is left unread when the header is null.
                    contractBillingInfo.Address = gr.Read<ContractAddressDTO>().ToList().FirstOrDefault();
                }
            }

            return contractBillingInfo;
        }

        /// <summary>
        /// A null filter is replaced by a new ContractFilter, so the Filters lookups below always
        /// have a filter to read.
        /// </summary>
        public async Task<IEnumerable<ContractDTO>> GetContractsAsync(IExecutionContext executionContext, IEntityFilter entityFilter = null)
        {
            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }

            var filter = entityFilter ?? new ContractFilter();

            // Filter out invalid status
            var status = filter.Filters.Get<string[]>("Status");
            // Loads the valid status ids on every call, before any contract query runs.
            var validStatus = (await _nameValueListsRepository.GetContractStatusesAsync().ConfigureAwait(false)).Select(s => s.Id).ToList();
            // For example, requesting ["Bogus"] against valid ["Open","Closed"] returns an empty
            // result without querying. Requesting ["Open","Bogus"] continues. A null or empty
            // status skips this check.
            if (status != null && status.Any() && !status.Intersect(validStatus).Any())
            {
                return Enumerable.Empty<ContractDTO>();
            }

            // Mutates the filter object in place, which is the caller's own filter when one was
            // passed in.
            RemoveInvalidStatusFromFilter(filter, status, validStatus);

            // The caller's ResourceId fills both ResourceId and LoggedInUserId; the remaining
            // values are converted from filter entries by the IN-clause and LIKE-clause extension
            // helpers.
            var parameters = new
            {
                ResourceId = executionContext.ResourceId,
                LoggedInUserId = executionContext.ResourceId,
                LineOfBusiness = filter.Filters.GetInClauseParameterValue<Guid>("LineOfBusiness"),
                Status = filter.Filters.GetInClauseParameterValue<string>("Status"),
                Contract = filter.Filters.GetLikeClauseParameterValue("Contract"),
                Customer = filter.Filters.GetLikeClauseParameterValue("Customer"),
                MainContact = filter.Filters.GetLikeClauseParameterValue("MainContact"),
                ContractManager = filter.Filters.GetLikeClauseParameterValue("ContractManager")
            };

            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Enabled))
            using (IDbConnection connection = _connectionProvider.GetConnection())
            {
                // The query text is built from the filter after status pruning, and ToList
                // materialises the rows before the connection is disposed.
                return (await connection.QueryAsync<ContractDTO>(_contractQueryProvider.GetRetrievalQueryContracts(filter), parameters)).ToList();
            }
        }

        /// <summary>
        /// Reads three result sets in order: the list header, the projected resources, then all
        /// qualifications for those resources.
        /// </summary>
        public async Task<ContractProjectedResourceListDTO> GetProjectedResourcesAsync(IExecutionContext executionContext, Guid contractId)
        {
            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }

            ContractProjectedResourceListDTO projectedResourceList;

            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Enabled))
            using (IDbConnection connection = _connectionProvider.GetConnection())
            using (var gr = await connection.QueryMultipleAsync(_contractQueryProvider.GetRetrievalQueryProjectedResources(), new { ContractId = contractId, ResourceId = executionContext.ResourceId }))
            {
                // Only the first header row is used; when it is absent, the resource and
                // qualification sets are not read and null is returned.
                projectedResourceList = gr.Read<ContractProjectedResourceListDTO>()?.ToList().FirstOrDefault();
                if (projectedResourceList != null)
                {
                    projectedResourceList.ProjectedResources = gr.Read<ContractProjectedResourceDTO>().ToList();
                    var qualifications = gr.Read<ContractProjectedResourceQualificationDTO>().ToList();
                    // Each resource gets a deferred Where over the already-materialised
                    // qualification list, so it can still be enumerated after the reader closes. A
                    // resource with no matches gets an empty sequence, not null.
                    projectedResourceList.ProjectedResources.ToList().ForEach(pr =>
                        pr.Qualifications = qualifications.Where(q => q.ProjectedResourceId == pr.ProjectedResourceId));
                }
            }
            return projectedResourceList;
        }

        /// <summary>
        /// Returns every SLA row for the contract as a list, which is empty when no rows match.
        /// </summary>
        public async Task<IEnumerable<ContractRequestSLADTO>> GetRequestSLAAsync(IExecutionContext executionContext, Guid contractId)
        {
            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }

            var parameters = new
            {
                ContractId = contractId,
                ResourceId = executionContext.ResourceId
            };

            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Enabled))
            using (IDbConnection connection = _connectionProvider.GetConnection())
            {
                return (await connection.QueryAsync<ContractRequestSLADTO>(_contractQueryProvider.GetRetrievalQueryRequestSLA(), parameters)).ToList();
            }
        }

        /// <summary>
        /// QueryFirstOrDefaultAsync yields the first row, or null when the query returns nothing.
        /// </summary>
        public async Task<ContractRevRecDTO> GetRevRecInfoAsync(IExecutionContext executionContext, Guid contractId)
        {
            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }

            var parameters = new
            {
                ContractId = contractId,
                ResourceId = executionContext.ResourceId
            };

            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Enabled))
            using (IDbConnection connection = _connectionProvider.GetConnection())
            {
                return await connection.QueryFirstOrDefaultAsync<ContractRevRecDTO>(_contractQueryProvider.GetRetrievalQueryRevRecInfo(), parameters);
            }
        }

        /// <summary>
        /// The contract id is sent under the parameter name MainContractId, which is the name this
        /// query binds.
        /// </summary>
        public async Task<IEnumerable<ContractSplitBillingDTO>> GetSplitBillingInfoAsync(IExecutionContext executionContext, Guid contractId)
        {
            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }

            var parameters = new
            {
                MainContractId = contractId,
                ResourceId = executionContext.ResourceId
            };

            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Enabled))
            using (IDbConnection connection = _connectionProvider.GetConnection())
            {
                return (await connection.QueryAsync<ContractSplitBillingDTO>(_contractQueryProvider.GetRetrievalQuerySplitBillingInfo(), parameters)).ToList();
            }
        }

        /// <summary>
        /// Runs the GetContractSummary stored procedure and returns its first row, or null when it
        /// returns none.
        /// </summary>
        public async Task<ContractSummaryDTO> GetSummaryAsync(IExecutionContext executionContext, Guid contractId)
        {
            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }

            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Enabled))
            using (IDbConnection connection = _connectionProvider.GetConnection())
            {
                return await connection.QueryFirstOrDefaultAsync<ContractSummaryDTO>(
                    "GetContractSummary",
                    new
                    {
                        ContractId = contractId,
                        ResourceId = executionContext.ResourceId
                    },
                    commandType: CommandType.StoredProcedure);
            }
        }

        /// <summary>
        /// When status is non-empty, replaces the Status filter with its intersection with the
        /// valid ids, which also drops duplicates: ["Open","Open","Bogus"] becomes ["Open"]. If the
        /// valid list is empty, Status becomes an empty array.
        /// </summary>
        private void RemoveInvalidStatusFromFilter(IEntityFilter filter, IList<string> status, IList<string> validStatus)
        {
            if (status != null && status.Any())
            {
                filter.Filters["Status"] = validStatus.Any() ? status.Intersect(validStatus).ToArray() : new string[] { };
            }
        }
    }
}
