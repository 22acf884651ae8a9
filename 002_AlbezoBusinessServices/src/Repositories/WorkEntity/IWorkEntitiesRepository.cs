/*
 * Reads work entities of a CPEntity kind, for a resource or from one entity, and reads work
 * defaults for a request or a task.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

using Albezo.CommonServices.Enumerations;
using Albezo.CommonServices.Framework;
using Albezo.BusinessServices.WebEntities.WorkEntity;

namespace Albezo.BusinessServices.Repositories.WorkEntity
{
    public interface IWorkEntitiesRepository
    {
        IEnumerable<BusinessServices.WebEntities.WorkEntity.WorkEntity> Get(Guid resourceId, CPEntity cpEntity);

        /// <summary>
        /// The one asynchronous member, and the one that takes an execution context.
        /// </summary>
        Task<BusinessServices.WebEntities.WorkEntity.WorkEntity> GetFromEntityAsync(IExecutionContext executionContext, CPEntity cpEntity, Guid entityId);

        WorkEntityDefault GetRequestWorkDefaults(Guid requestId);

        /// <summary>
        /// Needs both the task id and the resource id, while the request variant needs only the
        /// request id.
        /// </summary>
        WorkEntityDefault GetWorkDefaults(Guid taskId, Guid resourceId);
    }
}
