/*
 * Reads task status: all statuses of a resource, one task's status asynchronously, and the field
 * schemas for a task.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

using Albezo.BusinessServices.WebEntities.TaskStatus;
using Albezo.CommonServices.Framework;

namespace Albezo.BusinessServices.Repositories.TaskStatus
{
    public interface ITaskStatusRepository
    {
        IEnumerable<TaskStatusDTO> Get(Guid resourceId);

        Task<TaskStatusDTO> GetAsync(IExecutionContext executionContext, Guid taskId, Guid resourceId);

        /// <summary>
        /// Synchronous even though, like GetAsync, it takes an execution context and both task and
        /// resource ids.
        /// </summary>
        IEnumerable<FieldSchemaModel> GetFieldSchemas(IExecutionContext executionContext, Guid taskId, Guid resourceId);
    }
}
