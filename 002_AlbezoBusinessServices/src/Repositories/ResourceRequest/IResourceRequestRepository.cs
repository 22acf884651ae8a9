/*
 * Reads access data, skill categories and workflow status for one resource request, each keyed by
 * its id and returned as a task.
 */
using System;
using System.Collections.Generic;
using System.Security.AccessControl;
using System.Threading.Tasks;

using Albezo.CommonServices.Framework;

namespace Albezo.BusinessServices.Repositories.ResourceRequest
{
    public interface IResourceRequestRepository
    {
        Task<ResourceRequestAccessDTO> GetResourceRequestAccessAsync(IExecutionContext executionContext, Guid resourceRequestId);

        Task<IEnumerable<ResourceRequestSkillCategoryDTO>> GetResourceRequestSkillAsync(IExecutionContext executionContext, Guid resourceRequestId);

        /// <summary>
        /// Takes no execution context, like GetRequestWorkflowStatusAsync on the request
        /// repository.
        /// </summary>
        Task<ResourceRequestWorkflowStatusDTO> GetResourceRequestWorkflowStatusAsync(Guid resourceRequestId);
    }
}
