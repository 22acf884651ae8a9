/*
 * Declares reading workgroup settings by resource id or by workgroup id, both Guids.
 */
namespace Albezo.CommonServices.Shared.Workgroup
{
    using System;
    using Albezo.WebApi.Models.ResourceScheduling;
    
    public interface IResourceSchedulingWorksheetSettingsRepository
    {
        WorkgroupSettingsModel GetByResourceId(Guid id);

        WorkgroupSettingsModel GetByWorkgroupId(Guid id);
    }
}
