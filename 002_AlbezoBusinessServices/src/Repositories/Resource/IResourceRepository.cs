/*
 * Reads data for a single resource id: project history, skills, a summary and functions.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

using Albezo.BusinessServices.WebEntities.Resource;
using Albezo.CommonServices.Framework;

namespace Albezo.BusinessServices.Repositories.Resource
{
    public interface IResourceRepository
    {
        /// <summary>
        /// Synchronous and without an execution context, while the other three members take one and
        /// return tasks.
        /// </summary>
        IEnumerable<ResourceProjectHistoryDTO> GetProjectHistory(Guid resourceId);

        Task<IEnumerable<ResourceSkillDTO>> GetResourceSkillAsync(IExecutionContext executionContext, Guid resourceId);

        Task<ResourceSummaryDTO> GetSummaryAsync(IExecutionContext executionContext, Guid resourceId);

        Task<ResourceFunctionsDTO> GetFunctionsAsync(IExecutionContext executionContext, Guid resourceId);
    }
}
