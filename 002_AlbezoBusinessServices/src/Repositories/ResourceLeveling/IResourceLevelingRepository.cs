using System;

namespace Albezo.BusinessServices.Repositories.ResourceLeveling
{
    /// <summary>
    /// Internal to this assembly; cleans up leveling data tied to one background process.
    /// </summary>
    internal interface IResourceLevelingRepository
    {
        void Delete(Guid processId);
    }
}
