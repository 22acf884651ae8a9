/*
 * Contract with one asynchronous call that reads skill categories as SkillCategoryDTO items for
 * the given execution context.
 */
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Albezo.BusinessServices.Repositories.Qualification
{
    public interface IQualificationRepository
    {
        Task<IEnumerable<SkillCategoryDTO>> GetAsync(CommonServices.Framework.IExecutionContext executionContext);
    }
}
