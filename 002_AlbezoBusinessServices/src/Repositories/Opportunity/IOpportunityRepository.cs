namespace Albezo.BusinessServices.Repositories.Opportunity
{
    using System.Collections.Generic;
    using System.Threading.Tasks;

    using Albezo.CommonServices.Framework;

    /// <summary>
    /// Asynchronous read access to opportunities and to their fixed fees, products, services,
    /// expenses and forecast figures.
    /// </summary>
    public interface IOpportunityRepository
    {
        /// <summary>
        /// Gets the opportunities.
        /// </summary>
        /// <param name="executionContext">
        /// The execution context.
        /// </param>
        /// <param name="opportunityFilter">
        /// The opportunity filter.
        /// </param>
        /// <returns>
        /// The opportunity collection
        /// </returns>
        Task<IEnumerable<OpportunityDTO>> GetOpportunitiesAsync(IExecutionContext executionContext, IOpportunityFilter opportunityFilter = null);

        /// <summary>
        /// Gets the opportunity fixed fee.
        /// </summary>
        /// <param name="executionContext">
        /// The execution context.
        /// </param>
        /// <param name="opportunityId">
        /// The opportunity identifier.
        /// </param>
        /// <param name="fiscalPeriodId">
        /// The fiscal period identifier.
        /// </param>
        /// <returns>
        /// The opportunity fixed fee.
        /// </returns>
        Task<IEnumerable<OpportunityFixedFeeDTO>> GetOpportunityFixedFeesAsync(IExecutionContext executionContext, System.Guid opportunityId, System.Guid fiscalPeriodId);

        /// <summary>
        /// Gets the opportunity product.
        /// </summary>
        /// <param name="executionContext">
        /// The execution context.
        /// </param>
        /// <param name="opportunityId">
        /// The opportunity identifier.
        /// </param>
        /// <param name="fiscalPeriodId">
        /// The fiscal period identifier.
        /// </param>
        /// <returns>
        /// The opportunity product.
        /// </returns>
        Task<IEnumerable<OpportunityProductDTO>> GetOpportunityProductsAsync(IExecutionContext executionContext, System.Guid opportunityId, System.Guid fiscalPeriodId);

        /// <summary>
        /// Gets the opportunity service.
        /// </summary>
        /// <param name="executionContext">
        /// The execution context.
        /// </param>
        /// <param name="opportunityId">
        /// The opportunity identifier.
        /// </param>
        /// <param name="fiscalPeriodId">
        /// The fiscal period identifier.
        /// </param>
        /// <returns>
        /// The opportunity service.
        /// </returns>
        Task<IEnumerable<OpportunityServiceDTO>> GetOpportunityServicesAsync(IExecutionContext executionContext, System.Guid opportunityId, System.Guid fiscalPeriodId);

        /// <summary>
        /// Gets the opportunity summary.
        /// </summary>
        /// <param name="executionContext">
        /// The execution context.
        /// </param>
        /// <param name="opportunityId">
        /// The opportunity identifier.
        /// </param>
        /// <returns>
        /// The opportunity summary.
        /// </returns>
        Task<OpportunitySummaryDTO> GetSummaryAsync(IExecutionContext executionContext, System.Guid opportunityId);

        /// <summary>
        /// Gets the opportunity expenses.
        /// </summary>
        /// <param name="executionContext">
        /// The execution context.
        /// </param>
        /// <param name="opportunityId">
        /// The opportunity identifier.
        /// </param>
        /// <param name="fiscalPeriodId">
        /// The fiscal period identifier.
        /// </param>
        /// <returns>
        /// The opportunity expenses collection.
        /// </returns>
        Task<IEnumerable<OpportunityExpenseDTO>> GetOpportunityExpensesAsync(IExecutionContext executionContext, System.Guid opportunityId, System.Guid fiscalPeriodId);

        /// <summary>
        /// Gets the opportunity financial info.
        /// </summary>
        /// <param name="executionContext">
        /// The execution context.
        /// </param>
        /// <param name="opportunityId">
        /// The opportunity identifier.
        /// </param>
        /// <param name="fiscalPeriodId">
        /// The fiscal period identifier.
        /// </param>
        /// <returns>
        /// The opportunity financial information collection.
        /// </returns>
        Task<IEnumerable<OpportunityForecastFinancialInfoDTO>> GetOpportunityForestcastFinancialInfoAsync(IExecutionContext executionContext, System.Guid opportunityId, System.Guid fiscalPeriodId);
    }
}
