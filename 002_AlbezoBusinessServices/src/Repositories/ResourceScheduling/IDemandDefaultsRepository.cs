/*
 * Reads the demand defaults of one resource by id and saves changed ones, Update returning a
 * DemandDefaultsModel.
 */
using System;

using Albezo.WebApi.Models.ResourceScheduling;

namespace Albezo.BusinessServices.Repositories.ResourceScheduling
{
    public interface IDemandDefaultsRepository
    {
        DemandDefaultsModel Get(Guid resourceId);

        DemandDefaultsModel Update(DemandDefaultsModel demandDefaultsModel);
    }
}
