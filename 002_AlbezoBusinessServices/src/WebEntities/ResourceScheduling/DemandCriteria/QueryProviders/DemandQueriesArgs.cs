/*
 * Bundles demand criteria with a set of feature strings, which the factory reads before handing
 * the whole object to each per-kind query it builds.
 */
using System.Collections.Generic;
using Albezo.WebApi.Models.ResourceScheduling;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandCriteria.QueryProviders
{
    public class DemandQueriesArgs
    {
        #region Public Properties

        public DemandCriteriaModel Criteria { get; set; }

        public ISet<string> Features { get; set; }

        #endregion
    }
}
