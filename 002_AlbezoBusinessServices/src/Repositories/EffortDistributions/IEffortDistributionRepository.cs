/*
 * Declares two reads that take the same effort distribution filter type, one through Get and one
 * through GetActuals.
 */
namespace Albezo.BusinessServices.Repositories.EffortDistributions
{
    using System.Collections.Generic;

    using Albezo.BusinessServices.WebEntities.EffortDistributions;

    public interface IEffortDistributionRepository
    {
        IEnumerable<EffortDistributionDTO> Get(EffortDistributionFilterDTO filter);

        IEnumerable<EffortDistributionDTO> GetActuals(EffortDistributionFilterDTO filter);
    }
}
