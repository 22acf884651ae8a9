namespace Albezo.BusinessServices.Repositories.Budget
{
    using System.Threading.Tasks;

    using Albezo.CommonServices.Framework;

    /// <summary>
    /// Read access to budgets and budget contingencies.
    /// </summary>
    public interface IBudgetRepository
    {
        /// <summary>
        /// Gets the budget.
        /// </summary>
        /// <param name="executionContext">The execution context.</param>
        /// <param name="filter">The budget filter.</param>
        /// <returns>The budget and budget lines.</returns>
        Task<BudgetDTO> GetAsync(IExecutionContext executionContext, BudgetFilter filter);

        /// <summary>
        /// Gets the contingencies for a budget revision.
        /// </summary>
        /// <param name="executionContext">The execution context.</param>
        /// <param name="revisionId">The revision identifier.</param>
        /// <returns>The contingencies.</returns>
        Task<BudgetContingencyDTO> GetContingenciesAsync(IExecutionContext executionContext, System.Guid revisionId);
    }
}
