/*
 * Reads requests and their linked contracts, tasks and workflow status, each call returning a
 * task.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

using Albezo.CommonServices.Framework;

namespace Albezo.BusinessServices.Repositories.Request
{
    public interface IRequestRepository
    {
        Task<IEnumerable<RequestDTO>> GetAsync(IExecutionContext executionContext, RequestFilter filter);

        Task<IEnumerable<RelatedContractDTO>> GetRelatedContractsAsync(IExecutionContext executionContext, Guid requestId);

        Task<IEnumerable<RelatedTaskDTO>> GetRelatedTasksAsync(IExecutionContext executionContext, Guid requestId);

        /// <summary>
        /// The filter may be omitted and then arrives as null; unlike GetAsync it takes the
        /// IRequestFilter interface, not the concrete RequestFilter.
        /// </summary>
        Task<IEnumerable<RequestDTO>> GetRequestsAsync(IExecutionContext executionContext, IRequestFilter requestFilter = null);

        /// <summary>
        /// The one member here that takes no execution context, only the request id.
        /// </summary>
        Task<RequestWorkflowStatusDTO> GetRequestWorkflowStatusAsync(Guid requestId);
    }
}
