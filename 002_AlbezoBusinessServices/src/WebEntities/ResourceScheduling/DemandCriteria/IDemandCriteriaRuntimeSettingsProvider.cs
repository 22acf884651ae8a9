/*
 * Supplies a DemandCriteriaRuntimeSettingsModel through a parameterless Get.
 */
using Albezo.WebApi.Models.ResourceScheduling;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandCriteria
{
    public interface IDemandCriteriaRuntimeSettingsProvider
    {
        DemandCriteriaRuntimeSettingsModel Get();
    }
}
