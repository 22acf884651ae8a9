/*
 * Declares reading title definitions by entity, language and a flag passed as a string.
 */
using System.Collections.Generic;

namespace Albezo.CommonServices.MetaDataV2
{
    public interface ITitleDefinitionRepository
    {
        IEnumerable<TitleDefinitionEntityDTO> Get(string entity, string language, string itdFlag);
    }
}
