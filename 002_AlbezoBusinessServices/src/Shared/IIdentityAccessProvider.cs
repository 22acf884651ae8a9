/*
 * Asynchronously updates identity access; each identity is an abbreviation, dataset object and
 * field tuple, and filterFields defaults to null.
 */
using System.Threading.Tasks;

using Albezo.CommonServices.Framework;

namespace Albezo.BusinessServices.Shared
{
    public interface IIdentityAccessProvider
    {
        /// <summary>
        /// Takes the concrete ExecutionContext, not the IExecutionContext interface used elsewhere.
        /// </summary>
        System.Threading.Tasks.Task UpdateIdentityAccessAsync(ExecutionContext executionContext, string filterFields = null, params (string Abbreviation, object Dataset, string Field)[] identities);
    }
}
