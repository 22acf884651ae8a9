/*
 * Has two Create overloads: one returns a single IDemandQueryProvider, and the other returns a
 * dictionary with one IDemandQuery for each DemandType key.
 */
using System.Collections.Generic;
using Albezo.BusinessServices.ResourceScheduling;
using Albezo.WebApi.Models.ResourceScheduling;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandCriteria.QueryProviders
{
    public interface IDemandQueryProviderFactory
    {
        IDemandQueryProvider Create(DemandQueryProviderArgs args);
        IDictionary<DemandType, IDemandQuery> Create(DemandQueriesArgs args);
    }
}
