/*
 * Reads the DemandDefaultsModel for a resource id and updates it, with BrokenRules inherited from
 * IBrokenRules.
 */
using System;
using Albezo.WebApi.Models.ResourceScheduling;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandDefaults
{
    public interface IDemandDefaultsEntity : IBrokenRules
    {
        DemandDefaultsModel Get(Guid resourceId);

        DemandDefaultsModel Update(DemandDefaultsModel entity);
    }
}
