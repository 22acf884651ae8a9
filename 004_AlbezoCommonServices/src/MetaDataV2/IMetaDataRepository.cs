/*
 * Declares reading metadata entity records that match a filter.
 */
using System.Collections.Generic;

namespace Albezo.CommonServices.MetaDataV2
{
    public interface IMetaDataRepository
    {
        IEnumerable<MetaDataEntityDTO> Get(MetaDataEntityDTOFilter filter);
    }
}
