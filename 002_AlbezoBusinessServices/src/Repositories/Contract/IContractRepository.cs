namespace Albezo.BusinessServices.Repositories.Contract
{
    using System.Collections.Generic;
    using System.Threading.Tasks;

    using Albezo.CommonServices.Framework;
    using Albezo.BusinessServices.Repositories.EntityFilter;

    /// <summary>
    /// Asynchronous read access to contracts and their billing, revenue recognition, SLA and
    /// resource data.
    /// </summary>
    public interface IContractRepository
    {
        /// <summary>
        /// Gets one contract summary that the bill to info of a contract.
        /// </summary>
        /// <param name="executionContext">The execution context.</param>
        /// <param name="contractId">The contract Identifier.</param>
        /// <returns>The contract summary.</returns>
        Task<ContractBillingInfoDTO> GetBillingInfoAsync(IExecutionContext executionContext, System.Guid contractId);

        /// <summary>
        /// Gets the contracts.
        /// </summary>
        /// <param name="executionContext">The execution context.</param>
        /// <param name="entityFilter">Filter object, default is null.</param>
        /// <returns>The contract list.</returns>
        Task<IEnumerable<ContractDTO>> GetContractsAsync(IExecutionContext executionContext, IEntityFilter entityFilter);

        /// <summary>
        /// Gets the projected resources from contract setup.
        /// </summary>
        /// <param name="executionContext">The execution context.</param>
        /// <param name="contractId">The contract Identifier.</param>
        /// <returns>The projected resources from contract setup.</returns>
        Task<ContractProjectedResourceListDTO> GetProjectedResourcesAsync(IExecutionContext executionContext, System.Guid contractId);

        /// <summary>
        /// Gets the request SLAs.
        /// </summary>
        /// <param name="executionContext">The execution context.</param>
        /// <param name="contractId">The contract Identifier.</param>
        /// <returns>The request slas</returns>
        Task<IEnumerable<ContractRequestSLADTO>> GetRequestSLAAsync(IExecutionContext executionContext, System.Guid contractId);

        /// <summary>
        /// Gets the rev rec contract information.
        /// </summary>
        /// <param name="executionContext">The execution context.</param>
        /// <param name="contractId">The contract Identifier.</param>
        /// <returns>The rev rec information of a contract.</returns>
        Task<ContractRevRecDTO> GetRevRecInfoAsync(IExecutionContext executionContext, System.Guid contractId);

        /// <summary>
        /// Gets one contract split billings information.
        /// </summary>
        /// <param name="executionContext">The execution context.</param>
        /// <param name="contractId">The contract Identifier.</param>
        /// <returns>The split billing info collection of a contract.</returns>
        Task<IEnumerable<ContractSplitBillingDTO>> GetSplitBillingInfoAsync(IExecutionContext executionContext, System.Guid contractId);

        /// <summary>
        /// Gets one contract summary.
        /// </summary>
        /// <param name="executionContext">The execution context.</param>
        /// <param name="contractId">The contract Identifier.</param>
        /// <returns>The contract summary.</returns>
        Task<ContractSummaryDTO> GetSummaryAsync(IExecutionContext executionContext, System.Guid contractId);
    }
}
