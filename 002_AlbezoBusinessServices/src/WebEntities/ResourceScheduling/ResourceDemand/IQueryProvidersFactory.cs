/*
 * Builds ResourceDemandQueries for demand rows under an IExecutionContext, and a single dependent
 * query string from a set of entity ids.
 */
using System;
using System.Collections.Generic;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.ResourceScheduling;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.ResourceDemand
{
    public interface IQueryProvidersFactory
    {
        ResourceDemandQueries Create(IEnumerable<ResourceDemandModel> entities, IExecutionContext executionContext);
        string CreateDependent(IEnumerable<Guid> entityIds);
    }
}
