/*
 * Workforce planning criteria contract with BrokenRules inherited from IBrokenRules. Creating,
 * reading and updating take the concrete ExecutionContext, while GetPriority accepts any
 * IExecutionContext and DeleteAsync needs only a resource manager id.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.ResourceScheduling;
using Albezo.WebApi.Models.WorkforcePlanning;

namespace Albezo.BusinessServices.WebEntities.WorkforcePlanning
{
    public interface ICriteriaEntity : IBrokenRules
    {
        Task<CriteriaModel> CreateAsync(CriteriaModel entity, ExecutionContext executionContext);

        /// <summary>
        /// Task is written in full because the bare name resolves to the
        /// Albezo.BusinessServices.Task namespace; generic Task&lt;T&gt; is not affected.
        /// </summary>
        System.Threading.Tasks.Task DeleteAsync(Guid resourceManagerId);

        CriteriaModel Get(ExecutionContext executionContext);

        IEnumerable<CriteriaPriority> GetPriority(IExecutionContext executionContext);

        Task<CriteriaModel> UpdateAsync(CriteriaModel entity, ExecutionContext executionContext);

        Task<DemandCriteriaModel> CreateUpdateRSWFilterAsync(ExecutionContext executionContext);
    }
}
