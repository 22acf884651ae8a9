/*
 * Stores criteria for a resource manager: add and update asynchronously, delete by resource
 * manager id, and read criteria and priorities synchronously.
 */
using Albezo.BusinessServices.WebEntities.WorkforcePlanning;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.WorkforcePlanning;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Albezo.BusinessServices.Repositories.WorkforcePlanning
{
    public interface ICriteriaRepository
    {
        /// <summary>
        /// The model comes first and the execution context second, as in UpdateAsync.
        /// </summary>
        Task<CriteriaModel> AddAsync(CriteriaModel criteriaModel, IExecutionContext executionContext);

        /// <summary>
        /// Takes only the resource manager id, without an execution context.
        /// </summary>
        System.Threading.Tasks.Task DeleteAsync(Guid resourceManagerId);

        CriteriaModel Get(IExecutionContext executionContext);

        IEnumerable<CriteriaPriority> GetPriority(IExecutionContext executionContext);

        Task<CriteriaModel> UpdateAsync(CriteriaModel criteriaModel, IExecutionContext executionContext);
    }
}
