/*
 * Asynchronously lists criteria members, either all of them or those of one resource manager id.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Albezo.BusinessServices.Repositories.WorkforcePlanning
{
    public interface ICriteriaMembersRepository
    {
        Task<IEnumerable<CriteriaMember>> GetAsync();

        Task<IEnumerable<CriteriaMember>> GetAsync(Guid resourceManagerId);
    }
}
