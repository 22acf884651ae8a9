/*
 * Declares one query that returns committed demand effort records matching a filter object.
 */
namespace Albezo.BusinessServices.Repositories.CommittedDemandEffort
{
    using System.Collections.Generic;
    
    using Albezo.BusinessServices.WebEntities.DemandEffort;

    public interface ICommittedDemandEffortRepository
    {
        IEnumerable<CommittedDemandEffortDTO> Get(CommittedDemandEffortFilterDTO filter);
    }
}
