/*
 * Declares resource lookups by id, by id and project, or by email address, plus a resource-manager
 * check.
 */
using System;

namespace Albezo.CommonServices.Shared
{
    public interface IResourceInformationRepository
    {
        bool IsResourceManager(Guid resourceId);

        ResourceInformationDTO Get(Guid resourceId);

        /// <summary>
        /// A call with only a Guid binds to the one-argument Get, not to this overload's default.
        /// </summary>
        ResourceInformationDTO Get(Guid resourceId, bool getResourcePreferences = true);

        ResourceInformationDTO Get(Guid resourceId, Guid projectId);

        ResourceInformationDTO Get(string emailAddress);
    }
}
