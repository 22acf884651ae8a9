/*
 * Reads opportunity data from the database through Dapper, and opens each connection inside a
 * scope that suppresses any ambient transaction. The list method gets its SQL from the injected
 * query provider and pulls named values out of the filter. It then reads six result sets in a
 * fixed order and attaches the child lists to each opportunity by its id. The worksheet, forecast
 * and summary methods each call one stored procedure with the opportunity, the caller's resource
 * id and, except for the summary, a fiscal period. Every public method rejects a null execution
 * context before it touches the database.
 */
using Albezo.BusinessServices.Repositories.NameValueLists;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.KnowledgeManagement;
using Dapper;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;

namespace Albezo.BusinessServices.Repositories.Opportunity
{
    /// <summary>
    /// Repository to process opportunity related data
    /// </summary>
    public class OpportunityRepository : IOpportunityRepository
    {
        /// <summary>
        /// Supplies both the connections and the transaction scopes used by every query below.
        /// </summary>
        private readonly IConnectionProvider _connectionProvider;
        /// <summary>
        /// Builds the SQL text for the list query from the filter; its result sets must come back
        /// in the same order that GetOpportunitiesAsync reads them.
        /// </summary>
        private readonly IOpportunityQueryProvider _opportunityQueryProvider;
        private readonly INameValueListsRepository _nameValueListsRepository;

        /// <summary>
        /// Null dependencies fail here, when the repository is constructed, rather than on the
        /// first query.
        /// </summary>
        public OpportunityRepository(IConnectionProvider connectionProvider, IOpportunityQueryProvider opportunityQueryProvider, INameValueListsRepository nameValueListsRepository)
        {
            _connectionProvider = connectionProvider ?? throw new ArgumentNullException(nameof(connectionProvider));
            _opportunityQueryProvider = opportunityQueryProvider ?? throw new ArgumentNullException(nameof(opportunityQueryProvider));
            _nameValueListsRepository = nameValueListsRepository ?? throw new ArgumentNullException(nameof(nameValueListsRepository));

        }

        #region Opportunity
        /// <summary>
        /// Returns the opportunities matching the filter with their child collections attached; a
        /// null filter is replaced by a default OpportunityFilter, so the query provider and the
        /// parameter extraction always receive an instance.
        /// </summary>
        public async Task<IEnumerable<OpportunityDTO>> GetOpportunitiesAsync(IExecutionContext executionContext, IOpportunityFilter opportunityFilter = null)
        {
            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }
            var filter = opportunityFilter ?? new OpportunityFilter();
            var query = _opportunityQueryProvider.GetOpportunitiesQuery(filter);

            // Each value is looked up in the filter by key and sent as a named SQL parameter:
            // Status and ExcludedStatus are built as IN-clause values of Guids, and the four text
            // fields as LIKE-clause values, while the SQL from the query provider decides how each
            // one is used.
            var statusParamaterValue = filter.Filters.GetInClauseParameterValue<Guid>("Status");
            var excludedStatusParamaterValue = filter.Filters.GetInClauseParameterValue<Guid>("ExcludedStatus");
            var opportunityParamaterValue = filter.Filters.GetLikeClauseParameterValue("Opportunity");
            var customerParamaterValue = filter.Filters.GetLikeClauseParameterValue("Customer");
            var primaryContactParamaterValue = filter.Filters.GetLikeClauseParameterValue("PrimaryContact");
            var salesRepParamaterValue = filter.Filters.GetLikeClauseParameterValue("SalesRep");
            // Set inside the reader block; if the query throws, the exception propagates and the
            // return below is never reached.
            List<OpportunityDTO> response = null;

            // Suppress asks that these reads run outside any transaction the caller has open, and
            // async flow is enabled so the scope carries across the await below.
            using (_connectionProvider.CreateTransactionScope(System.Transactions.TransactionScopeOption.Suppress,
            System.Transactions.TransactionScopeAsyncFlowOption.Enabled))
            {
                using (IDbConnection connection = _connectionProvider.GetConnection())
                {
                    // LoggedInUserId and ResourceId carry the same value, so the SQL can refer to
                    // the caller by either name.
                    using (var reader = await connection.QueryMultipleAsync(query, new
                    {
                        filter.EntityId,
                        executionContext.ResourceId,
                        LoggedInUserId = executionContext.ResourceId,
                        StatusParameter = statusParamaterValue,
                        ExcludedStatusParameter = excludedStatusParamaterValue,
                        OpportunityParameter = opportunityParamaterValue,
                        CustomerParameter = customerParamaterValue,
                        PrimaryContactParameter = primaryContactParamaterValue,
                        SalesRepParameter = salesRepParamaterValue,
                    }
                    ).ConfigureAwait(false))
                    {
                        // Result sets are read strictly in this order: opportunities, available-to
                        // resources, sales teams, competitors, status histories, attachments;
                        // changing the order of these reads, or of the SELECTs in the query, maps
                        // rows to the wrong types.
                        response = reader.Read<OpportunityDTO>().ToList();

                        // Each row is split at the Id column: the columns before it become the
                        // opportunity Guid and the rest become an IdentityField. Rows are then
                        // grouped by opportunity id, so rows with ids A, A, B give {A: two
                        // resources, B: one resource}.
                        var availableToResources = reader.Read<Guid, IdentityField<Guid>, KeyValuePair<Guid, IdentityField<Guid>>>((opportunityId, resource) => new KeyValuePair<Guid, IdentityField<Guid>>(opportunityId, resource), "Id", true).ToLookup(a => a.Key, x => x.Value).ToDictionary(a => a.Key, a => a.ToList());
                        // When the set is empty, the property keeps whatever the DTO gives it;
                        // otherwise an opportunity with no rows gets null, because SingleOrDefault
                        // over no match yields the default of List.
                        if (availableToResources.Any())
                        {
                            // The Select changes and returns the same DTO instances; ToList forces
                            // the assignments to run now, before the reader moves on to the next
                            // set.
                            response = response.Select(c =>
                            {
                                c.AvailableToResources = availableToResources.Where(a => a.Key == c.OpportunityId).Select(a => a.Value).SingleOrDefault();
                                return c;
                            }).ToList();
                        }

                        // Same split at Id and per-opportunity grouping as the previous set, here
                        // for sales teams.
                        var salesTeams = reader.Read<Guid, IdentityField<Guid>, KeyValuePair<Guid, IdentityField<Guid>>>((opportunityId, resource) => new KeyValuePair<Guid, IdentityField<Guid>>(opportunityId, resource), "Id", true).ToLookup(a => a.Key, x => x.Value).ToDictionary(a => a.Key, a => a.ToList());
                        if (salesTeams.Any())
                        {
                            response = response.Select(c =>
                            {
                                c.SalesTeams = salesTeams.Where(a => a.Key == c.OpportunityId).Select(a => a.Value).SingleOrDefault();
                                return c;
                            }).ToList();
                        }

                        // Competitors use the same Id split and grouping by opportunity.
                        var competitors = reader.Read<Guid, IdentityField<Guid>, KeyValuePair<Guid, IdentityField<Guid>>>((opportunityId, competitor) => new KeyValuePair<Guid, IdentityField<Guid>>(opportunityId, competitor), "Id", true).ToLookup(a => a.Key, x => x.Value).ToDictionary(a => a.Key, a => a.ToList());
                        if (competitors.Any())
                        {
                            response = response.Select(c =>
                            {
                                c.Competitors = competitors.Where(a => a.Key == c.OpportunityId).Select(a => a.Value).SingleOrDefault();
                                return c;
                            }).ToList();
                        }

                        // Histories map straight to DTOs that carry their own OpportunityId, so
                        // they are filtered per opportunity instead of grouped; if at least one
                        // history exists anywhere, an opportunity without any gets an empty list
                        // rather than null.
                        var statusHistories = reader.Read<OpportunityStatusHistoryDTO>().ToList();
                        if (statusHistories.Any()) response = response.Select(c =>
                        {
                            c.StatusHistories = statusHistories.Where(sh => sh.OpportunityId == c.OpportunityId).ToList();
                            return c;
                        }).ToList();

                        // Attachments split at AttachmentId rather than Id, so in this result set
                        // the KnowledgeItemDTO columns must begin with AttachmentId.
                        var attachments = reader.Read<Guid, KnowledgeItemDTO, KeyValuePair<Guid, KnowledgeItemDTO>>((opportunityId, attachment) => new KeyValuePair<Guid, KnowledgeItemDTO>(opportunityId, attachment), "AttachmentId", true)
                            .ToLookup(a => a.Key, x => x.Value).ToDictionary(a => a.Key, a => a.ToList());

                        if (attachments.Any())
                        {
                            response = response.Select(c =>
                            {
                                c.Attachments = attachments.Where(a => a.Key == c.OpportunityId).Select(a => a.Value).SingleOrDefault();
                                return c;
                            }).ToList();
                        }
                    }
                }
            }
            // Returns a new list copy of the populated DTOs.
            return response.ToList();
        }

        /// <summary>
        /// Loads the expense worksheet rows for one opportunity and fiscal period, as seen by the
        /// calling resource.
        /// </summary>
        public async Task<IEnumerable<OpportunityExpenseDTO>> GetOpportunityExpensesAsync(IExecutionContext executionContext, Guid opportunityId, Guid fiscalPeriodId)
        {
            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }
            using (_connectionProvider.CreateTransactionScope(System.Transactions.TransactionScopeOption.Suppress,
            System.Transactions.TransactionScopeAsyncFlowOption.Enabled))
            {
                using (IDbConnection connection = _connectionProvider.GetConnection())
                {
                    // The procedure name is sent with CommandType.StoredProcedure, so the
                    // anonymous object's members bind by name as the procedure's OpportunityId,
                    // ResourceId and FiscalPeriodId parameters.
                    var result = await connection.QueryAsync<OpportunityExpenseDTO>(
                      "Opp_LoadExpenseWorkSheetFromProfile",
                      new
                      {
                          OpportunityId = opportunityId,
                          ResourceId = executionContext.ResourceId,
                          FiscalPeriodId = fiscalPeriodId
                      },
                      commandType: CommandType.StoredProcedure).ConfigureAwait(false);

                    // Falls back to an empty sequence if Dapper returns null, so callers can
                    // enumerate the result without a null check.
                    return result?.ToList() ?? Enumerable.Empty<OpportunityExpenseDTO>();
                }
            }
        }

        /// <summary>
        /// Loads fixed-fee worksheet rows with the same three parameters and the same empty-result
        /// handling as the expense method.
        /// </summary>
        public async Task<IEnumerable<OpportunityFixedFeeDTO>> GetOpportunityFixedFeesAsync(IExecutionContext executionContext, Guid opportunityId, Guid fiscalPeriodId)
        {
            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }
            using (_connectionProvider.CreateTransactionScope(System.Transactions.TransactionScopeOption.Suppress,
            System.Transactions.TransactionScopeAsyncFlowOption.Enabled))
            {
                using (IDbConnection connection = _connectionProvider.GetConnection())
                {
                    var result = await connection.QueryAsync<OpportunityFixedFeeDTO>(
                      "Opp_LoadFixedFeeWorkSheetFromProfile",
                      new
                      {
                          OpportunityId = opportunityId,
                          ResourceId = executionContext.ResourceId,
                          FiscalPeriodId = fiscalPeriodId
                      },
                      commandType: CommandType.StoredProcedure).ConfigureAwait(false);

                    return result?.ToList() ?? Enumerable.Empty<OpportunityFixedFeeDTO>();
                }
            }
        }

        /// <summary>
        /// Loads forecast financial rows for the opportunity and fiscal period, one DTO for each
        /// row the procedure returns.
        /// </summary>
        public async Task<IEnumerable<OpportunityForecastFinancialInfoDTO>> GetOpportunityForestcastFinancialInfoAsync(IExecutionContext executionContext, Guid opportunityId, Guid fiscalPeriodId)
        {
            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }
            using (_connectionProvider.CreateTransactionScope(System.Transactions.TransactionScopeOption.Suppress,
            System.Transactions.TransactionScopeAsyncFlowOption.Enabled))
            {
                using (IDbConnection connection = _connectionProvider.GetConnection())
                {
                    var result = await connection.QueryAsync<OpportunityForecastFinancialInfoDTO>(
                      "Opp_ForecastFinancialInfoFromProfile",
                      new
                      {
                          OpportunityId = opportunityId,
                          ResourceId = executionContext.ResourceId,
                          FiscalPeriodId = fiscalPeriodId
                      },
                      commandType: CommandType.StoredProcedure).ConfigureAwait(false);

                    return result?.ToList() ?? Enumerable.Empty<OpportunityForecastFinancialInfoDTO>();
                }
            }
        }

        /// <summary>
        /// Loads product worksheet rows; the parameters and the empty fallback match the other
        /// worksheet loaders.
        /// </summary>
        public async Task<IEnumerable<OpportunityProductDTO>> GetOpportunityProductsAsync(IExecutionContext executionContext, Guid opportunityId, Guid fiscalPeriodId)
        {
            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }
            using (_connectionProvider.CreateTransactionScope(System.Transactions.TransactionScopeOption.Suppress,
            System.Transactions.TransactionScopeAsyncFlowOption.Enabled))
            {
                using (IDbConnection connection = _connectionProvider.GetConnection())
                {
                    var result = await connection.QueryAsync<OpportunityProductDTO>(
                      "Opp_LoadProductWorkSheetFromProfile",
                      new
                      {
                          OpportunityId = opportunityId,
                          ResourceId = executionContext.ResourceId,
                          FiscalPeriodId = fiscalPeriodId
                      },
                      commandType: CommandType.StoredProcedure).ConfigureAwait(false);

                    return result?.ToList() ?? Enumerable.Empty<OpportunityProductDTO>();
                }
            }
        }

        /// <summary>
        /// Loads service worksheet rows in the same way as the product loader.
        /// </summary>
        public async Task<IEnumerable<OpportunityServiceDTO>> GetOpportunityServicesAsync(IExecutionContext executionContext, Guid opportunityId, Guid fiscalPeriodId)
        {
            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }
            using (_connectionProvider.CreateTransactionScope(System.Transactions.TransactionScopeOption.Suppress,
            System.Transactions.TransactionScopeAsyncFlowOption.Enabled))
            {
                using (IDbConnection connection = _connectionProvider.GetConnection())
                {
                    var result = await connection.QueryAsync<OpportunityServiceDTO>(
                      "Opp_LoadServiceWorkSheetFromProfile",
                      new
                      {
                          OpportunityId = opportunityId,
                          ResourceId = executionContext.ResourceId,
                          FiscalPeriodId = fiscalPeriodId
                      },
                      commandType: CommandType.StoredProcedure).ConfigureAwait(false);

                    return result?.ToList() ?? Enumerable.Empty<OpportunityServiceDTO>();
                }
            }
        }

        /// <summary>
        /// Returns the first row of the summary procedure mapped to a DTO, or null when the
        /// procedure returns no rows; any further rows are ignored.
        /// </summary>
        public async Task<OpportunitySummaryDTO> GetSummaryAsync(IExecutionContext executionContext, Guid opportunityId)
        {
            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }
            using (_connectionProvider.CreateTransactionScope(System.Transactions.TransactionScopeOption.Suppress,
            System.Transactions.TransactionScopeAsyncFlowOption.Enabled))
            {
                using (IDbConnection connection = _connectionProvider.GetConnection())
                {
                    return await connection.QueryFirstOrDefaultAsync<OpportunitySummaryDTO>(
                      "GetOpportunitySummary",
                      new
                      {
                          OpportunityId = opportunityId,
                          ResourceId = executionContext.ResourceId,
                      },
                      commandType: CommandType.StoredProcedure);
                }
            }
        }
        #endregion
    }
}
