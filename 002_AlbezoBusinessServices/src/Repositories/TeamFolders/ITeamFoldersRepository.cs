/*
 * Asynchronously reads one team folder by id; the entity id is optional and defaults to null.
 */
using Albezo.CommonServices.Framework;
using System;
using System.Threading.Tasks;

namespace Albezo.BusinessServices.Repositories.TeamFolders
{
    public interface ITeamFoldersRepository
    {
        Task<TeamFolderDTO> GetTeamFolderAsync(IExecutionContext executionContext, Guid teamFolderId, Guid? entityId = null);
    }
}
