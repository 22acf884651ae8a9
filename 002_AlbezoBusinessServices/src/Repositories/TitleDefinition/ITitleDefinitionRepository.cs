/*
 * Asynchronously reads title definitions; both the type and the item are optional strings that
 * default to null.
 */
using System.Collections.Generic;
using System.Threading.Tasks;

using Albezo.CommonServices.Framework;

namespace Albezo.BusinessServices.Repositories.TitleDefinition
{
    public interface ITitleDefinitionRepository
    {
        Task<IEnumerable<TitleDefinitionDTO>> GetTitleDefinitionAsync(IExecutionContext executionContext, string titleDefinitionType = null, string item = null);
    }
}
