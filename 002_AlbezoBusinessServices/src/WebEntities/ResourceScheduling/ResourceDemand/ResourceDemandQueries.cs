/*
 * Groups the SQL for one refresh run: optional text to run before and after, plus the per-entity
 * IRefreshQuery batches. The constructor starts them as empty strings and an empty list rather
 * than null.
 */
using Albezo.BusinessServices.WebEntities.ResourceScheduling.ResourceDemand.Queries;
using System.Collections.Generic;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.ResourceDemand
{
    public class ResourceDemandQueries
    {
        public ResourceDemandQueries()
        {
            PostRefreshQuery = string.Empty;
            PreRefreshQuery = string.Empty;
            DemandQueries = new List<IRefreshQuery>();
        }

        public string PostRefreshQuery { get; set; }

        public string PreRefreshQuery { get; set; }

        public IEnumerable<IRefreshQuery> DemandQueries { get; set; }
    }
}
