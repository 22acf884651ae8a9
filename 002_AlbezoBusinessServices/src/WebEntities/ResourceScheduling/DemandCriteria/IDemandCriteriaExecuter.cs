/*
 * Runs demand criteria described by DemandCriteriaArgs and returns nothing to the caller.
 */
using Albezo.WebApi.Models.ResourceScheduling;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandCriteria
{
    public interface IDemandCriteriaExecuter
    {
        void ExecuteCriteria(DemandCriteriaArgs args);
    }
}
