/*
 * Declares one read returning late task records for a given resource identifier.
 */
namespace Albezo.BusinessServices.Repositories.LateTasks
{
    using System;
    using System.Collections.Generic;
    
    using Albezo.BusinessServices.WebEntities.LateTasks;

    public interface ILateTasksRepository
    {
        IEnumerable<LateTasksDTO> Get(Guid resourceId);
    }
}
