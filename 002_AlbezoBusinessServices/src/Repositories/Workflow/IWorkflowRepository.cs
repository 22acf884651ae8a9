/*
 * Asynchronously returns the active workflow process instance steps for one entity, given its
 * WorkflowEntityType and id.
 */
using Albezo.CommonServices.Framework;
using System;
using System.Threading.Tasks;

namespace Albezo.BusinessServices.Repositories.Workflow
{
    public interface IWorkflowRepository
    {
        Task<ActiveWorkflowProcessInstanceStepsDTO> GetActiveProcessInstanceStepsForEntityAsync(IExecutionContext executionContext, WorkflowEntityType entity, Guid entityId);
    }
}
