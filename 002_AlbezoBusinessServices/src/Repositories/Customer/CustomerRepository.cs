/*
 * Loads customer data through Dapper: one opportunity's customer profile, a filtered customer list
 * with its related collections, and one customer's summary. Each query opens its connection inside
 * a transaction scope that suppresses any ambient transaction. For the list, sales-status filter
 * values are first checked against the valid ids from the name-value lists repository. Five result
 * sets are then read in a fixed order and attached to their customers by customer id.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Albezo.BusinessServices.Repositories.EntityFilter;
using Albezo.BusinessServices.Repositories.NameValueLists;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.Extensions;
using Albezo.WebApi.Models.KnowledgeManagement;
using Dapper;

#pragma warning disable IDE0130
namespace Albezo.BusinessServices.Repositories.Customer;
#pragma warning restore IDE0130


/// <summary>
/// Represents the repository for accessing customers information.
/// </summary>
public class CustomerRepository : ICustomerRepository
{
    private readonly Albezo.CommonServices.Framework.IConnectionProvider _connectionProvider;
    /// <summary>
    /// Supplies the SQL text for the profile and list queries; the list SQL is built from the
    /// filter.
    /// </summary>
    private readonly ICustomerQueryProvider _customerQueryProvider;
    /// <summary>
    /// Used only to get the valid sales status ids that the SalesStatus filter is checked against.
    /// </summary>
    private readonly INameValueListsRepository _nameValueListsRepository;

    /// <summary>
    /// Initializes a new instance of the <see cref="CustomerRepository"/> class.
    /// </summary>
    /// <exception cref="ArgumentNullException">Thrown if any parameters are null.</exception>
    public CustomerRepository(
        Albezo.CommonServices.Framework.IConnectionProvider connectionProvider,
        ICustomerQueryProvider customerQueryProvider,
        INameValueListsRepository nameValueListsRepository
        )
    {
        _connectionProvider = connectionProvider ?? throw new ArgumentNullException(nameof(connectionProvider));
        _customerQueryProvider = customerQueryProvider ?? throw new ArgumentNullException(nameof(customerQueryProvider));
        _nameValueListsRepository = nameValueListsRepository ?? throw new ArgumentNullException(nameof(nameValueListsRepository));
    }

    /// <inheritdoc/>
    public async Task<CustomerOpportunityProfileDTO> GetCustomerProfileAsync(Guid opportunityId)
    {
        var opportunityIdParam = new { OpportunityId = opportunityId };
        // Suppress runs the read outside any ambient transaction, and async flow lets the scope
        // survive the await inside it. The connection is opened inside the scope so that it does
        // not enlist.
        using (_connectionProvider.CreateTransactionScope(System.Transactions.TransactionScopeOption.Suppress, System.Transactions.TransactionScopeAsyncFlowOption.Enabled))
        {
            using (var connection = _connectionProvider.GetConnection())
            {
                // Yields null when the opportunity has no matching row.
                return await connection.QueryFirstOrDefaultAsync<CustomerOpportunityProfileDTO>(
                    _customerQueryProvider.GetRetrievalCustomerForOpportunityProfile(),
                    opportunityIdParam
                ).ConfigureAwait(false);
            }
        }
    }

    /// <inheritdoc/>
    public async Task<IEnumerable<CustomerDTO>> GetCustomersAsync(Albezo.CommonServices.Framework.IExecutionContext executionContext, IEntityFilter entityFilter = null)
    {
        // With no filter given, a new CustomerFilter is used; a filter that is passed in gets its
        // SalesStatus entry changed below.
        var filter = entityFilter ?? new CustomerFilter();

        var salesStatus = filter.Filters.Get<string[]>("SalesStatus");
        var validSalesStatus = (await _nameValueListsRepository.GetSalesStatusAsync().ConfigureAwait(false)).Select(s => s.Id).ToList();
        // If every requested status is unknown, an empty list is returned and the database is
        // never queried. For example, a request for ["X"] with valid ids ["A","B"] returns nothing
        // at once.
        if (salesStatus != null && salesStatus.Any() && !salesStatus.Intersect(validSalesStatus).Any())
        {
            return Enumerable.Empty<CustomerDTO>();
        }

        // Reduces the filter to the known statuses before the parameters and SQL are built. For
        // example, ["A","X"] with valid ids ["A","B"] leaves ["A"].
        RemoveInvalidSalesStatusFromFilter(filter, salesStatus, validSalesStatus);

        // The same resource id is sent as both AdministratorRssId and LoggedInUserId.
        var parameters = new
        {
            AdministratorRssId = executionContext.ResourceId,
            LoggedInUserId = executionContext.ResourceId,
            SalesStatus = filter.Filters.GetInClauseParameterValue<string>("SalesStatus"),
            AccountType = filter.Filters.GetInClauseParameterValue<Guid>("AccountType"),
            AccountManager = filter.Filters.GetLikeClauseParameterValue("AccountManager"),
            Customer = filter.Filters.GetLikeClauseParameterValue("Customer"),
            SalesRep = filter.Filters.GetLikeClauseParameterValue("SalesRep"),
        };

        using (_connectionProvider.CreateTransactionScope(System.Transactions.TransactionScopeOption.Suppress, System.Transactions.TransactionScopeAsyncFlowOption.Enabled))
        {
            using (var connection = _connectionProvider.GetConnection())
            {
                // The result sets must be read in this order: customers, sales status histories,
                // available resources, billing offices, attachments. The SQL from the query
                // provider has to return them in that order.
                using (var results = await connection.QueryMultipleAsync(_customerQueryProvider.GetRetrievalCustomersQuery(filter), parameters).ConfigureAwait(false))
                {
                    var customers = results.Read<CustomerDTO>().ToList();

                    var salesStatusHistories = results.Read<CustomerSalesStatusHistoryDTO>().ToList();
                    // When no history rows come back, SalesStatusHistories is left as the DTO had
                    // it rather than set to an empty list.
                    if (salesStatusHistories.Any())
                    {
                        customers = customers.Select(c =>
                        {
                            c.SalesStatusHistories = salesStatusHistories.Where(ssh => ssh.CustomerId == c.CustomerId).ToList();
                            return c;
                        }).ToList();
                    }

                    // Multi-mapping splits each row at the Id column: the columns before it give
                    // the customer id and the columns from it on give the resource. The rows are
                    // then grouped into one list per customer id.
                    var availableToResources = results.Read<Guid, IdentityField<Guid>, KeyValuePair<Guid, IdentityField<Guid>>>(
                        (customerId, resource) => new KeyValuePair<Guid, IdentityField<Guid>>(customerId, resource),
                        splitOn: "Id"
                    ).ToLookup(a => a.Key, x => x.Value)
                    .ToDictionary(a => a.Key, a => a.ToList());

                    if (availableToResources.Any())
                    {
                        customers = customers.Select(c =>
                        {
                            // The dictionary holds at most one entry per key, so SingleOrDefault
                            // gives that customer's list, or null when the customer has none.
                            c.AvailableToResources = availableToResources.Where(a => a.Key == c.CustomerId).Select(a => a.Value).SingleOrDefault();
                            return c;
                        }).ToList();
                    }

                    var billingOffices = results.Read<Guid, IdentityField<Guid>, KeyValuePair<Guid, IdentityField<Guid>>>(
                        (customerId, billingOffice) => new KeyValuePair<Guid, IdentityField<Guid>>(customerId, billingOffice),
                        splitOn: "Id"
                    ).ToLookup(a => a.Key, x => x.Value)
                    .ToDictionary(a => a.Key, a => a.ToList());

                    if (billingOffices.Any())
                    {
                        customers = customers.Select(c =>
                        {
                            c.BillingOffices = billingOffices.Where(a => a.Key == c.CustomerId).Select(a => a.Value).SingleOrDefault();
                            return c;
                        }).ToList();
                    }

                    // Attachment rows split at AttachmentId instead of Id, so the columns from
                    // AttachmentId on map to KnowledgeItemDTO.
                    var attachments = results.Read<Guid, KnowledgeItemDTO, KeyValuePair<Guid, KnowledgeItemDTO>>(
                        (customerId, attachment) => new KeyValuePair<Guid, KnowledgeItemDTO>(customerId, attachment),
                        splitOn: "AttachmentId"
                    ).ToLookup(a => a.Key, x => x.Value)
                    .ToDictionary(a => a.Key, a => a.ToList());

                    if (attachments.Any())
                    {
                        customers = customers.Select(c =>
                        {
                            c.Attachments = attachments.Where(a => a.Key == c.CustomerId).Select(a => a.Value).SingleOrDefault();
                            return c;
                        }).ToList();
                    }

                    return customers;
                }
            }
        }
    }

    /// <inheritdoc/>
    public async Task<CustomerSummaryDTO> GetSummaryAsync(Albezo.CommonServices.Framework.IExecutionContext executionContext, Guid customerId)
    {
        // Checked because its ResourceId is read for the procedure parameters.
        if (executionContext == null)
        {
            throw new ArgumentNullException(nameof(executionContext));
        }
        var parameters = new
        {
            CustomerId = customerId,
            AdministratorRssId = executionContext.ResourceId
        };

        using (_connectionProvider.CreateTransactionScope(System.Transactions.TransactionScopeOption.Suppress, System.Transactions.TransactionScopeAsyncFlowOption.Enabled))
        {
            using (var connection = _connectionProvider.GetConnection())
            {
                // Runs the GetCustomerSummary stored procedure and yields null when it returns no
                // row.
                return await connection.QueryFirstOrDefaultAsync<CustomerSummaryDTO>(
                    "GetCustomerSummary",
                    parameters,
                    commandType: CommandType.StoredProcedure
                );
            }
        }
    }

    /// <summary>
    /// Does nothing when no SalesStatus values were requested, so the filter then leaves status
    /// unrestricted.
    /// </summary>
    private void RemoveInvalidSalesStatusFromFilter(IEntityFilter filter, IList<string> salesStatus, IList<string> validSalesStatus)
    {
        if (salesStatus != null && salesStatus.Any())
        {
            // With no valid ids, the entry becomes an empty array. Otherwise it keeps only the
            // requested values that are valid, in their requested order, with duplicates removed
            // by Intersect.
            filter.Filters["SalesStatus"] = !validSalesStatus.Any()
                ? new string[Array.Empty<string>().Count()]
                : salesStatus.Intersect(validSalesStatus).ToArray();
        }
    }
}
