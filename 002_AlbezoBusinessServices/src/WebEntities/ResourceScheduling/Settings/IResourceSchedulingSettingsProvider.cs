/*
 * Supplies a ResourceSchedulingSettingsModel through a parameterless Get.
 */
using Albezo.WebApi.Models.ResourceScheduling;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.Settings
{
    public interface IResourceSchedulingSettingsProvider
    {
        ResourceSchedulingSettingsModel Get();
    }
}
