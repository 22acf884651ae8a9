using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Transactions;

using Dapper;

using Albezo.BusinessServices.Repositories.EntityFilter;
using Albezo.BusinessServices.Repositories.NameValueLists;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.CommonServices;

namespace Albezo.BusinessServices.Repositories.Invoice
{
    /// <summary>
    /// Provides methods for searching for invoices and credit notes.
    /// </summary>
    public class InvoiceRepository : IInvoiceRepository
    {
        /// <summary>
        /// The connection provider.
        /// </summary>
        private readonly IConnectionProvider _connectionProvider;

        /// <summary>
        /// The invoice query provider.
        /// </summary>
        private readonly IInvoiceQueryProvider _invoiceQueryProvider;

        /// <summary>
        /// The name value lists repository.
        /// </summary>
        private readonly INameValueListsRepository _nameValueListsRepository;

        #region Constructor

        /// <summary>
        /// Initializes a new instance of the <see cref="InvoiceRepository"/> class.
        /// </summary>
        /// <param name="connectionProvider">The connection provider.</param>
        /// <param name="invoiceQueryProvider">The invoice query provider.</param>
        /// <param name="nameValueListsRepository">The name value lists repository.</param>
        /// <exception cref="System.ArgumentNullException">
        /// When <paramref name="connectionProvider"/> is null.
        /// or When <paramref name="invoiceQueryProvider"/> is null.
        /// or When <paramref name="nameValueListsRepository"/> is null.
        /// </exception>
        public InvoiceRepository(IConnectionProvider connectionProvider, IInvoiceQueryProvider invoiceQueryProvider, INameValueListsRepository nameValueListsRepository)
        {
            _connectionProvider = connectionProvider ?? throw new ArgumentNullException(nameof(connectionProvider));
            _invoiceQueryProvider = invoiceQueryProvider
                                    ?? throw new ArgumentNullException(nameof(invoiceQueryProvider));
            _nameValueListsRepository = nameValueListsRepository
                                        ?? throw new ArgumentNullException(nameof(nameValueListsRepository));
        }

        #endregion

        #region Methods

        /// <summary>
        /// Gets the invoices asynchronously.
        /// </summary>
        /// <param name="executionContext">The execution context.</param>
        /// <param name="invoiceFilter">The invoice filter.</param>
        /// <returns>The list of invoices from the database mapped to a collection of invoices.</returns>
        /// <exception cref="NotAuthorizedException">When current user does not have Invoice or Credit Note entity.</exception>
        public async Task<IEnumerable<InvoiceDTO>> GetInvoicesAsync(IExecutionContext executionContext, IInvoiceFilter invoiceFilter = null)
        {
            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }
            // "VI" lets the user see invoices and "VCN" credit notes; either one alone is enough,
            // and the SQL then holds only that branch.
            bool viewInvoice = executionContext.Features.Contains("VI"),
                 viewCreditNote = executionContext.Features.Contains("VCN");
            if (!viewInvoice && !viewCreditNote)
            {
                throw new NotAuthorizedException();
            }
            // A null filter means an unfiltered search over everything the user can reach.
            var filter = invoiceFilter ?? new InvoiceFilter();
            PageContentNameValueList pageContent = PageContentNameValueList.GetStrings(new int[] { 71129 }); // get the Credit Note suffix from database based on system setting
            string creditNoteSuffix = pageContent.GetPageContentValue(71129);

            // When a status filter is given but none of its values are allowed for this entity,
            // the result is empty at once instead of the filter being dropped, which would widen
            // the search to every status.
            var invoiceStatuses = filter.Filters.Get<string[]>("Status");
            var validStatuses = (await _nameValueListsRepository.GetBoundInvoiceStatusesAsync(executionContext, filter.EntityType, filter.EntityId).ConfigureAwait(false)).Select(s => s.Id).ToList();
            if (invoiceStatuses != null && invoiceStatuses.Any() && !invoiceStatuses.Intersect(validStatuses).Any())
            {
                return Enumerable.Empty<InvoiceDTO>();
            }
            // Keeps only the allowed values; if the allowed list is empty the filter becomes an
            // empty array.
            RemoveInvalidValuesFromFilter(filter, "Status", invoiceStatuses, validStatuses);

            var billingOffices = filter.Filters.Get<Guid[]>("BillingOffice");
            var validBillingOffices = (await _nameValueListsRepository.GetBoundInvoiceBillingOfficesAsync(executionContext, filter.EntityType, filter.EntityId).ConfigureAwait(false)).Select(s => s.Id).ToList();
            // Same rule as the status check: a billing office filter whose values are all unknown
            // gives an empty result, not an unfiltered one.
            if (billingOffices != null && billingOffices.Any() && !billingOffices.Intersect(validBillingOffices).Any())
            {
                return Enumerable.Empty<InvoiceDTO>();
            }
            RemoveInvalidValuesFromFilter(filter, "BillingOffice", billingOffices, validBillingOffices);

            // Query params:
            // 1. Current entity ID
            // 2. Current user id
            // 3. Credit note suffix
            // 4. BillingOffice filter
            // 5. Status filter
            // 6. Status filter
            // 7. Invoice filter
            // 8. Customer filter
            // 9. Contract filter
            var queryParameters = new
            {
                CurrentEntityId = filter.EntityId,
                LoggedInUserId = executionContext.ResourceId,
                CreditNoteSuffix = creditNoteSuffix,
                BillingOfficeFilter = filter.Filters.GetInClauseParameterValue<Guid>("BillingOffice"),
                StatusFilter = filter.Filters.GetInClauseParameterValue<string>("Status"),
                StatusFilterCreditNote = filter.Filters.GetInClauseParameterValue<string>("Status"),
                InvoiceFilter = filter.Filters.GetLikeClauseParameterValue("Invoice"),
                CustomerFilter = filter.Filters.GetLikeClauseParameterValue("Customer"),
                ContractFilter = filter.Filters.GetLikeClauseParameterValue("Contract")
            };

            // Suppress keeps this read out of any ambient transaction; async flow is needed so the
            // scope follows the awaited query.
            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Enabled))
            using (var connection = _connectionProvider.GetConnection())
            {
                // The query creates and drops #AccessibleInvoices, so it must run as one batch on
                // one connection.
                return (await connection.QueryAsync<InvoiceDTO>(_invoiceQueryProvider.GetRetrievalQueryInvoices(filter, viewInvoice, viewCreditNote), queryParameters).ConfigureAwait(false)).ToList();
            }
        }


        /// <summary>
        /// Only touches filters that were given; a missing or empty filter entry is left as it was.
        /// Duplicate values are removed by Intersect.
        /// </summary>
        private static void RemoveInvalidValuesFromFilter<T>(IEntityFilter filter, string filterName, IList<T> filterValues, IList<T> validValues)
        {
            if (filterValues != null && filterValues.Any())
            {
                filter.Filters[filterName] = validValues.Any() ? filterValues.Intersect(validValues).ToArray() : Array.Empty<T>();
            }
        }
        #endregion
    }
}
