/*
 * Create, read, update and delete for demand criteria; Add and Update return a model, while Get
 * and Delete select by DemandCriteriaArgs.
 */
using Albezo.WebApi.Models.ResourceScheduling;
using System.Collections.Generic;

namespace Albezo.BusinessServices.Repositories.ResourceScheduling
{
    public interface IDemandCriteriaRepository
    {
        DemandCriteriaModel Add(DemandCriteriaModel entity);

        void Delete(DemandCriteriaArgs args);

        IEnumerable<DemandCriteriaModel> Get(DemandCriteriaArgs args);

        DemandCriteriaModel Update(DemandCriteriaModel entity);
    }
}
