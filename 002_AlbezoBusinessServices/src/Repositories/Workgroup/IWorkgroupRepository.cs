/*
 * Asynchronously reads WorkgroupDTO items for the given execution context.
 */
using System.Collections.Generic;
using System.Threading.Tasks;

using Albezo.CommonServices.Framework;

namespace Albezo.BusinessServices.Repositories.Workgroup
{
    public interface IWorkgroupRepository
    {
        Task<IEnumerable<WorkgroupDTO>> GetAsync(IExecutionContext executionContext);
    }
}
