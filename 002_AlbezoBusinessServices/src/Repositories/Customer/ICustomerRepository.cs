namespace Albezo.BusinessServices.Repositories.Customer
{
    using System.Collections.Generic;
    using System.Threading.Tasks;

    using Albezo.CommonServices.Framework;

    /// <summary>
    /// Asynchronous read access to customers, customer summaries and customer profile data for
    /// opportunities.
    /// </summary>
    public interface ICustomerRepository
    {
        /// <summary>
        /// Gets the billing related information (customer specific)
        /// </summary>
        /// <param name="opportunityId">The opportunity identifier.</param>
        /// <returns>CustomerOpportunityProfileDTO object</returns>
        Task<CustomerOpportunityProfileDTO> GetCustomerProfileAsync(System.Guid opportunityId);

        /// <summary>
        /// Gets the customers.
        /// </summary>
        /// <param name="executionContext">The execution context.</param>
        /// <param name="entityFilter">Filter object, default is null.</param>
        /// <returns>The customer list.</returns>
        Task<IEnumerable<CustomerDTO>> GetCustomersAsync(IExecutionContext executionContext, Repositories.EntityFilter.IEntityFilter entityFilter = null);

        /// <summary>
        /// Gets one customer summary.
        /// </summary>
        /// <param name="executionContext">The execution context.</param>
        /// <param name="customerId">The customer Identifier.</param>
        Task<CustomerSummaryDTO> GetSummaryAsync(IExecutionContext executionContext, System.Guid customerId);
    }
}
