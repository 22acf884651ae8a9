/*
 * Demand criteria contract that also exposes BrokenRules through IBrokenRules. Delete, Get and
 * ExecuteCriteria take DemandCriteriaArgs, while Add and Update take and return a
 * DemandCriteriaModel.
 */
using Albezo.WebApi.Models.ResourceScheduling;
using System.Collections.Generic;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandCriteria
{
    public interface IDemandCriteriaEntity : IBrokenRules
    {
        DemandCriteriaModel Add(DemandCriteriaModel entity);

        void Delete(DemandCriteriaArgs args);

        void ExecuteCriteria(DemandCriteriaArgs args);

        IEnumerable<DemandCriteriaModel> Get(DemandCriteriaArgs args);

        DemandCriteriaModel Update(DemandCriteriaModel entity);
    }
}
