/*
 * Returns the workgroup resource tree of one resource as a sequence of WorkgroupResourceDTO items.
 */
using System;
using System.Collections.Generic;

using Albezo.BusinessServices.WebEntities.ResourceScheduling.Resources;

namespace Albezo.BusinessServices.Repositories.ResourceScheduling
{
    public interface IWorkgroupResourceRepository
    {
        IEnumerable<WorkgroupResourceDTO> GetWorkgroupResourceTree(Guid resourceId);
    }
}
