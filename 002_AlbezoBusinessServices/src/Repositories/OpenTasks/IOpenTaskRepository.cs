/*
 * Declares asynchronous access to an open task's restriction data, identified by project and task:
 * GetAsync reads it as a DTO, and PreserveOpenTask stores a supplied model.
 */
namespace Albezo.BusinessServices.Repositories.OpenTasks
{
    using System.Threading.Tasks;

    using Albezo.CommonServices.Framework;
    using Albezo.WebApi.Models.Task;

    public interface IOpenTaskRepository
    {
        Task<OpenTaskRestrictionDTO> GetAsync(IExecutionContext executionContext, System.Guid projectId, System.Guid taskId);

        Task PreserveOpenTask(IExecutionContext executionContext, System.Guid projectId, System.Guid taskId, OpenTaskRestrictionModel openTask);
    }
}
