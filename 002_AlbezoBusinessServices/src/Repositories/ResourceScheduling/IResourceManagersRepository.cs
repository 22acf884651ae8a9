/*
 * Returns the ManagedResources of one resource id in a single synchronous call.
 */
using System;
using Albezo.BusinessServices.ResourceScheduling;

namespace Albezo.BusinessServices.Repositories.ResourceScheduling
{
    public interface IResourceManagersRepository
    {
        ManagedResources Get(Guid resourceId);
    }
}
